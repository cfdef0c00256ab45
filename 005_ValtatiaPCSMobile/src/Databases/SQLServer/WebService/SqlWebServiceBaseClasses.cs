/*
 * Lets callers use a subset of the ADO.NET SQL Server classes either against a direct connection
 * or against result rows held in memory. Each wrapper checks whether it holds a real
 * System.Data.SqlClient object and forwards to it if so; otherwise it works from data it already
 * has. In memory, SqlDataReader is built from column names, type-name strings and raw rows, and
 * converts every cell once through SqlWebServiceDataConversion; SqlDataAdapter fills a DataTable
 * by reading from a command's reader. The conversion class also maps CLR types and values to those
 * type names, to SqlDbType values and to T-SQL type text, so its lists must stay in step.
 * Parameters gather in SqlWebServiceParameterCollection, and a transaction only does work when its
 * connection holds a real connection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Valtatia.PCS.Mobile.Databases.SQLServer.WebService
{
	/// <summary>
	/// Fills a DataTable from a SqlCommand, either through a real ADO.NET adapter or by copying
	/// rows from the command's reader.
	/// </summary>
	public class SqlDataAdapter : IDisposable
	{
		private SqlCommand m_scCommand;
		private System.Data.SqlClient.SqlDataAdapter m_daRealAdapter;
		
		public SqlDataAdapter(SqlCommand scCommand)
		{
			m_scCommand = scCommand;

			// The real adapter is created only when the connection holds a real connection;
			// whether it is null then selects the path in Fill, FillAsync and Dispose.
			if (m_scCommand.Connection.m_scRealConnection != null)
			{
				m_daRealAdapter = new System.Data.SqlClient.SqlDataAdapter(m_scCommand.m_scRealCommand);
			}
		}

		public int Fill(DataTable dtTable)
		{
			if (m_daRealAdapter != null)
			{
				// Runs before every real fill, as in FillAsync; the real adapter then returns its
				// own row count.
				m_scCommand.SyncParameters();

				return m_daRealAdapter.Fill(dtTable);
			}

			Dictionary<string, int> dicColumns = new Dictionary<string, int>();
			// Existing rows are cleared, so each fill replaces the table's contents instead of
			// appending; existing columns are kept and matched by lower-cased name.
			dtTable.Rows.Clear();
			foreach (DataColumn dcTemp in dtTable.Columns)
			{
				dicColumns[dcTemp.ColumnName.ToLower()] = dcTemp.Ordinal;
			}

			using (SqlDataReader sdrReader = m_scCommand.ExecuteReader())
			{
				for (int intColumn = 0; intColumn < sdrReader.FieldCount; intColumn++)
				{
					// A reader column missing from the table is added with the reader's name and
					// field type, e.g. a reader column "Qty" of type int on a table with no "qty"
					// becomes a new int column; a name already present in any case reuses the
					// existing column and its type.
					if (!dicColumns.ContainsKey(sdrReader.GetName(intColumn).ToLower()))
					{
						dicColumns[sdrReader.GetName(intColumn).ToLower()] = dtTable.Columns.Add(sdrReader.GetName(intColumn), sdrReader.GetFieldType(intColumn)).Ordinal;
					}
				}

				int intRows = 0;
				while (sdrReader.Read())
				{
					DataRow drRow = dtTable.NewRow();
					for (int intColumn = 0; intColumn < sdrReader.FieldCount; intColumn++)
					{
						if (dicColumns.ContainsKey(sdrReader.GetName(intColumn).ToLower()))
						{
							// A null from GetValue is stored as DBNull.Value. The ContainsKey
							// check always passes, because the loop above added every reader
							// column; if two reader columns share a name, the later one overwrites
							// the same cell.
							drRow[dicColumns[sdrReader.GetName(intColumn).ToLower()]] = sdrReader.GetValue(intColumn) ?? DBNull.Value;
						}
					}
					dtTable.Rows.Add(drRow);
					intRows++;
				}

				// Returns the number of rows read; an empty result gives 0 and leaves the table
				// empty but with the reader's columns added.
				return intRows;
			}
		}

		public async Task<int> FillAsync(DataTable dtTable)
		{
			if (m_daRealAdapter != null)
			{
				m_scCommand.SyncParameters();

				// The real path calls the synchronous Fill, so this branch finishes without
				// awaiting.
				return m_daRealAdapter.Fill(dtTable);
			}

			Dictionary<string, int> dicColumns = new Dictionary<string, int>();
			dtTable.Rows.Clear();
			foreach (DataColumn dcTemp in dtTable.Columns)
			{
				// Keys are lower-cased so result columns match table columns regardless of case.
				dicColumns[dcTemp.ColumnName.ToLower()] = dcTemp.Ordinal;
			}

			// Only opening the reader is awaited; rows are then read with the synchronous Read.
			using (SqlDataReader sdrReader = await m_scCommand.ExecuteReaderAsync())
			{
				for (int intColumn = 0; intColumn < sdrReader.FieldCount; intColumn++)
				{
					if (!dicColumns.ContainsKey(sdrReader.GetName(intColumn).ToLower()))
					{
						dicColumns[sdrReader.GetName(intColumn).ToLower()] = dtTable.Columns.Add(sdrReader.GetName(intColumn), sdrReader.GetFieldType(intColumn)).Ordinal;
					}
				}

				int intRows = 0;
				while (sdrReader.Read())
				{
					// Values are read in reader order and placed into the row through dicColumns
					// by column name.
					object[] aobjValues = new object[sdrReader.FieldCount];

					// GetValues copies the whole row at once; the loop below turns any null into
					// DBNull.Value before the values are placed.
					sdrReader.GetValues(aobjValues);
					for (int intIndex = 0; intIndex < aobjValues.Length; intIndex++)
					{
						if (aobjValues[intIndex] == null)
						{
							aobjValues[intIndex] = DBNull.Value;
						}
					}
					DataRow drRow = dtTable.NewRow();
					for (int intIndex = 0; intIndex < aobjValues.Length; intIndex++)
					{
						// No ContainsKey check is needed here, because every reader column was
						// added to dicColumns before the first row.
						drRow[dicColumns[sdrReader.GetName(intIndex).ToLower()]] = aobjValues[intIndex];
					}
					dtTable.Rows.Add(drRow);
					intRows++;
				}

				return intRows;
			}
		}

		public void Dispose()
		{
			// Only the real adapter is disposed; the command is not disposed here.
			m_daRealAdapter?.Dispose();
		}
	}
	
	/// <summary>
	/// Every member first tries the wrapped real reader and falls back to the in-memory columns and
	/// rows when there is none.
	/// </summary>
	public class SqlDataReader : DbDataReader
	{
		#region Variables
		private readonly System.Data.SqlClient.SqlDataReader m_drRealDataReader;
		private readonly string[] m_astrColumnNames;
		private readonly string[] m_astrDataTypes;
		/// <summary>
		/// Converted rows in their original order; m_llnCurrent marks the current row and is null
		/// before the first Read.
		/// </summary>
		private readonly LinkedList<object[]> m_llRows;
		private Dictionary<string, int> m_dicOrdinals;
		private LinkedListNode<object[]> m_llnCurrent;
		private bool m_blnClosed;
		#endregion

		#region Properties
		public string ApiUrl { get; set; }
		public string ApiKey { get; set; }
		/// <summary>
		/// In-memory results report depth 0 and RecordsAffected -1, and HasRows is true when at
		/// least one row was supplied.
		/// </summary>
		public override int Depth => m_drRealDataReader?.Depth ?? 0;
		public override int FieldCount => m_drRealDataReader?.FieldCount ?? m_astrColumnNames.Length;
		public override bool HasRows => m_drRealDataReader?.HasRows ?? m_llRows.First != null;
		public override bool IsClosed => m_drRealDataReader?.IsClosed ?? m_blnClosed;
		public override int RecordsAffected => m_drRealDataReader?.RecordsAffected ?? -1;
		public override object this[int ordinal] => m_drRealDataReader?[ordinal] ?? GetValue(ordinal);
		public override object this[string name] => m_drRealDataReader?[name] ?? GetValue(GetOrdinal(name));
		#endregion

		#region Methods
		/// <summary>
		/// In memory, the typed getters unbox the stored value, so it must already have that exact
		/// CLR type; e.g. an "int32" cell is a boxed int, so GetInt32 succeeds but GetInt64 on it
		/// throws InvalidCastException. DBNull cells throw too, so check IsDBNull first.
		/// </summary>
		public override bool GetBoolean(int ordinal)
		{
			return m_drRealDataReader?.GetBoolean(ordinal) ?? (bool)GetValue(ordinal);
		}
		
		public override byte GetByte(int ordinal)
		{
			return m_drRealDataReader?.GetByte(ordinal) ?? (byte)GetValue(ordinal);
		}
		
		public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length)
		{
			// Chunked byte reads need a real reader; in memory a whole byte[] can be taken with
			// GetValue.
			if (m_drRealDataReader == null)
			{
				throw new NotImplementedException();
			}
			
			return m_drRealDataReader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
		}
		
		public override char GetChar(int ordinal)
		{
			return m_drRealDataReader?.GetChar(ordinal) ?? (char)GetValue(ordinal);
		}
		
		public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length)
		{
			if (m_drRealDataReader == null)
			{
				throw new NotImplementedException();
			}
			
			return m_drRealDataReader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
		}
		
		public override DateTime GetDateTime(int ordinal)
		{
			return m_drRealDataReader?.GetDateTime(ordinal) ?? (DateTime)GetValue(ordinal);
		}
		
		public override decimal GetDecimal(int ordinal)
		{
			return m_drRealDataReader?.GetDecimal(ordinal) ?? (decimal)GetValue(ordinal);
		}
		
		public override double GetDouble(int ordinal)
		{
			return m_drRealDataReader?.GetDouble(ordinal) ?? (double)GetValue(ordinal);
		}
		
		public override float GetFloat(int ordinal)
		{
			return m_drRealDataReader?.GetFloat(ordinal) ?? (float)GetValue(ordinal);
		}
		
		public override Guid GetGuid(int ordinal)
		{
			return m_drRealDataReader?.GetGuid(ordinal) ?? (Guid)GetValue(ordinal);
		}
		
		public override short GetInt16(int ordinal)
		{
			return m_drRealDataReader?.GetInt16(ordinal) ?? (short)GetValue(ordinal);
		}
		
		public override int GetInt32(int ordinal)
		{
			return m_drRealDataReader?.GetInt32(ordinal) ?? (int)GetValue(ordinal);
		}
		
		public override long GetInt64(int ordinal)
		{
			return m_drRealDataReader?.GetInt64(ordinal) ?? (long)GetValue(ordinal);
		}
		
		public override string GetString(int ordinal)
		{
			return m_drRealDataReader?.GetString(ordinal) ?? (string)GetValue(ordinal);
		}
		
		public override int GetValues(object[] values)
		{
			if (m_drRealDataReader != null)
			{
				return m_drRealDataReader.GetValues(values);
			}

			// Copies as many values as both the array and the row hold, e.g. a 3-slot array on a
			// 5-column row gets the first 3 values and 3 is returned. A current row is needed, so
			// Read must have returned true.
			int intLength = Math.Min(values.Length, m_llnCurrent.Value.Length);
			
			for (int intIndex = 0; intIndex < intLength; intIndex++)
			{
				values[intIndex] = m_llnCurrent.Value[intIndex];
			}
			
			return intLength;
		}
		
		public override string GetDataTypeName(int ordinal)
		{
			if (m_drRealDataReader == null)
			{
				throw new NotImplementedException();
			}

			return m_drRealDataReader.GetDataTypeName(ordinal);
		}
		
		public override IEnumerator GetEnumerator()
		{
			if (m_drRealDataReader == null)
			{
				throw new NotImplementedException();
			}
			
			return m_drRealDataReader.GetEnumerator();
		}
		
		public override Type GetFieldType(int ordinal)
		{
			// In memory, the type comes from the column's type-name string through GetDataType.
			return m_drRealDataReader?.GetFieldType(ordinal) ?? SqlWebServiceDataConversion.GetDataType(m_astrDataTypes[ordinal]);
		}
		
		public override bool IsDBNull(int ordinal)
		{
			// In memory, both null and DBNull count as null, though the constructor already turns
			// null into DBNull.
			return m_drRealDataReader?.IsDBNull(ordinal) ?? (m_llnCurrent.Value[ordinal] == null || m_llnCurrent.Value[ordinal] is DBNull);
		}

		public override bool NextResult()
		{
			// In-memory data holds one result set, so NextResult returns false.
			return m_drRealDataReader?.NextResult() ?? false;
		}
		
		public override int GetOrdinal(string name)
		{
			if (m_drRealDataReader != null)
			{
				return m_drRealDataReader.GetOrdinal(name);
			}
			
			// Lookup ignores case because the constructor lower-cased the keys; with duplicate
			// column names the last one's index wins.
			if (m_dicOrdinals.ContainsKey(name.ToLower()))
			{
				return m_dicOrdinals[name.ToLower()];
			}
			
			throw new IndexOutOfRangeException("Column '" + name + "' was not found in result set.");
		}
		
		public override bool Read()
		{
			if (m_drRealDataReader != null)
			{
				return m_drRealDataReader.Read();
			}
			
			// Before the first Read the node is null, so the first call moves to the head of the
			// list, and an empty list returns false; later calls step to the next node until the
			// end is passed.
			if (m_llnCurrent == null)
			{
				m_llnCurrent = m_llRows?.First;

				if (m_llnCurrent == null)
				{
					return false;
				}
			}
			else
			{
				m_llnCurrent = m_llnCurrent.Next;
			}
			
			return m_llnCurrent != null;
		}

		public override Task<bool> ReadAsync(System.Threading.CancellationToken cancellationToken)
		{
			// In memory, Read runs synchronously and its result is wrapped in a completed task.
			return m_drRealDataReader?.ReadAsync(cancellationToken) ?? Task.FromResult(Read());
		}
		
		public override string GetName(int ordinal)
		{
			return m_drRealDataReader?.GetName(ordinal) ?? m_astrColumnNames[ordinal];
		}
		
		public override object GetValue(int ordinal)
		{
			return m_drRealDataReader?.GetValue(ordinal) ?? m_llnCurrent.Value[ordinal];
		}
		
		public override void Close()
		{
			if (m_drRealDataReader != null)
			{
				m_drRealDataReader.Close();
			}
			else
			{
				// In memory, Close only sets the flag that IsClosed reports.
				m_blnClosed = true;
			}
		}
		#endregion

		#region Constructors
		internal SqlDataReader(System.Data.SqlClient.SqlDataReader drRealDataReader)
		{
			m_drRealDataReader = drRealDataReader;
		}

		/// <summary>
		/// Column names, type names and row cells are matched by index, so each row needs at least
		/// as many cells as there are column names; extra cells are dropped.
		/// </summary>
		internal SqlDataReader(string[] astrColumnNames, string[] astrDataTypes, List<object[]> lstRows)
		{
			m_astrColumnNames = astrColumnNames;
			m_astrDataTypes = astrDataTypes;

			m_dicOrdinals = new Dictionary<string, int>();
			for (int intIndex = 0; intIndex < astrColumnNames.Length; intIndex++)
			{
				// Lower-cased keys let GetOrdinal match names in any case.
				m_dicOrdinals[astrColumnNames[intIndex].ToLower()] = intIndex;
			}

			m_llRows = new LinkedList<object[]>();
			foreach (object[] aobjRow in lstRows)
			{
				object[] aobjConvertedRow = new object[astrColumnNames.Length];
				for (int intIndex = 0; intIndex < aobjConvertedRow.Length; intIndex++)
				{
					// Each cell is converted once here, e.g. a 42L value in an "int32" column
					// becomes int 42, so the typed getters can unbox it later.
					aobjConvertedRow[intIndex] = SqlWebServiceDataConversion.ConvertDataType(aobjRow[intIndex], astrDataTypes[intIndex]);
				}
				m_llRows.AddLast(aobjConvertedRow);
			}
		}
		#endregion
	}
	
	/// <summary>
	/// Keeps only the message of a wrapped exception; its type, stack trace and inner exception are
	/// not carried over.
	/// </summary>
	public class SqlException : Exception
	{
		#region Constructor
		internal SqlException(Exception e) : base(e.Message)
		{
		}

		internal SqlException(string strMessage) : base(strMessage)
		{
		}
		#endregion
	}
	
	public class SqlParameter
	{
		#region Properties
		public string ParameterName { get; set; }
		public SqlDbType SqlDbType { get; set; }
		public object Value { get; set; }
		#endregion

		#region Constructors
		public SqlParameter()
		{
		}

		public SqlParameter(string strParameterName, object objValue)
		{
			ParameterName = strParameterName;
			// The type is inferred from the value, e.g. a string gives NVarChar, and null or
			// DBNull also gives NVarChar; unsupported value types throw InvalidCastException.
			SqlDbType = SqlWebServiceDataConversion.GetSqlDbType(objValue);
			Value = objValue;
		}

		/// <summary>
		/// Leaves Value null until the caller sets it.
		/// </summary>
		public SqlParameter(string strParameterName, SqlDbType sdtType)
		{
			ParameterName = strParameterName;
			SqlDbType = sdtType;
		}
		#endregion
	}
	
	/// <summary>
	/// Begins a real transaction only when the connection holds a real connection; otherwise
	/// Commit, Rollback and Dispose do nothing.
	/// </summary>
	public class SqlTransaction : IDisposable
	{
		#region Variables
		internal readonly System.Data.SqlClient.SqlTransaction m_stRealTransaction;
		#endregion

		#region Constructors
		public SqlTransaction(SqlConnection scConnection)
		{
			if (scConnection.m_scRealConnection != null)
			{
				m_stRealTransaction = scConnection.m_scRealConnection.BeginTransaction();
			}
		}

		public SqlTransaction(SqlConnection scConnection, string strTransactionName)
		{
			if (scConnection.m_scRealConnection != null)
			{
				m_stRealTransaction = scConnection.m_scRealConnection.BeginTransaction(strTransactionName);
			}
		}
		#endregion

		#region Methods
		public void Commit()
		{
			m_stRealTransaction?.Commit();
		}
		
		public void Rollback()
		{
			m_stRealTransaction?.Rollback();
		}

		public void Dispose()
		{
			m_stRealTransaction?.Dispose();
		}
		#endregion
	}

	/// <summary>
	/// Maps between a fixed set of lower-case type names, CLR types, SqlDbType values and T-SQL
	/// type text. A type name known to ConvertDataType but not to GetDataType makes the reader fail
	/// later, so the name lists must change together.
	/// </summary>
	internal static class SqlWebServiceDataConversion
	{
		#region Methods
		internal static object ConvertDataType(object objSource, string strDataType)
		{
			if (objSource == null)
			{
				// Null becomes DBNull.Value before the type name is checked, so nulls pass for any
				// type name, even an unknown one.
				return DBNull.Value;
			}

			// Names are compared case-sensitively, so "Int32" reaches the default branch and
			// throws.
			switch (strDataType)
			{
				case "bool":
					return Convert.ToBoolean(objSource);
				case "byte":
					return Convert.ToByte(objSource);
				case "bytearray":
					// JSON carries binary values as Base64 text.
					return objSource is string strBase64 ? Convert.FromBase64String(strBase64) : (byte[])objSource;
				case "char":
					return Convert.ToChar(objSource);
				case "datetime":
					return Convert.ToDateTime(objSource);
				case "decimal":
					return Convert.ToDecimal(objSource);
				case "double":
					return Convert.ToDouble(objSource);
				case "float":
					return Convert.ToSingle(objSource);
				case "guid":
					// Goes through the string form so both Guid values and Guid text are accepted.
					return Guid.Parse(objSource.ToString());
				case "int16":
					return Convert.ToInt16(objSource);
				case "int32":
					return Convert.ToInt32(objSource);
				case "int64":
					return Convert.ToInt64(objSource);
				case "string":
					return Convert.ToString(objSource);
				// These columns hold only DBNull; GetDataType has no case for them, so
				// GetFieldType on such a column throws.
				case "dbnull":
					return DBNull.Value;
				case "null":
					return DBNull.Value;
				default:
					throw new InvalidCastException("Unsupported data type " + strDataType + ".");
			}
		}

		internal static Type GetDataType(string strDataType)
		{
			switch (strDataType)
			{
				case "bool":
					return typeof(bool);
				case "byte":
					return typeof(byte);
				case "bytearray":
					return typeof(byte[]);
				case "char":
					return typeof(char);
				case "datetime":
					return typeof(DateTime);
				case "decimal":
					return typeof(decimal);
				case "double":
					return typeof(double);
				case "float":
					return typeof(float);
				case "guid":
					return typeof(Guid);
				case "int16":
					return typeof(short);
				case "int32":
					return typeof(int);
				case "int64":
					return typeof(long);
				case "string":
					return typeof(string);
				default:
					throw new InvalidCastException("Unsupported data type " + strDataType + ".");
			}
		}

		/// <summary>
		/// Reverse of GetDataType for the same thirteen types; any other type, including nullable
		/// ones such as int?, throws.
		/// </summary>
		internal static string GetDataTypeName(Type tType)
		{
			if (tType == typeof(bool))
			{
				return "bool";
			}
			else if (tType == typeof(byte))
			{
				return "byte";
			}
			else if (tType == typeof(byte[]))
			{
				return "bytearray";
			}
			else if (tType == typeof(char))
			{
				return "char";
			}
			else if (tType == typeof(DateTime))
			{
				return "datetime";
			}
			else if (tType == typeof(decimal))
			{
				return "decimal";
			}
			else if (tType == typeof(double))
			{
				return "double";
			}
			else if (tType == typeof(float))
			{
				return "float";
			}
			else if (tType == typeof(Guid))
			{
				return "guid";
			}
			else if (tType == typeof(short))
			{
				return "int16";
			}
			else if (tType == typeof(int))
			{
				return "int32";
			}
			else if (tType == typeof(long))
			{
				return "int64";
			}
			else if (tType == typeof(string))
			{
				return "string";
			}
			else
			{
				throw new InvalidCastException("Unsupported data type " + tType.Name + ".");
			}
		}
		
		internal static SqlDbType GetSqlDbType(object objValue)
		{
			// Checks use the exact runtime type in this order, e.g. a boxed int gives Int, a
			// DateTime gives DateTime2, a double gives Float and a float gives Real; types outside
			// the list, such as uint, throw.
			if (objValue == null || objValue is DBNull)
			{
				return SqlDbType.NVarChar;
			}
			else if (objValue is bool)
			{
				return SqlDbType.Bit;
			}
			else if (objValue is byte)
			{
				return SqlDbType.TinyInt;
			}
			else if (objValue is byte[])
			{
				return SqlDbType.VarBinary;
			}
			else if (objValue is char)
			{
				return SqlDbType.Char;
			}
			else if (objValue is DateTime)
			{
				return SqlDbType.DateTime2;
			}
			else if (objValue is decimal)
			{
				return SqlDbType.Decimal;
			}
			else if (objValue is double)
			{
				return SqlDbType.Float;
			}
			else if (objValue is float)
			{
				return SqlDbType.Real;
			}
			else if (objValue is Guid)
			{
				return SqlDbType.UniqueIdentifier;
			}
			else if (objValue is short)
			{
				return SqlDbType.SmallInt;
			}
			else if (objValue is int)
			{
				return SqlDbType.Int;
			}
			else if (objValue is long)
			{
				return SqlDbType.BigInt;
			}
			else if (objValue is string)
			{
				return SqlDbType.NVarChar;
			}
			else
			{
				throw new InvalidCastException($"Unsupported data type {objValue}.");
			}
		}

		internal static string GetSqlTypeString(Type tType)
		{
			if (tType == typeof(bool))
			{
				return "BIT";
			}
			else if (tType == typeof(byte))
			{
				return "TINYINT";
			}
			else if (tType == typeof(byte[]))
			{
				return "VARBINARY(MAX)";
			}
			else if (tType == typeof(char))
			{
				return "NCHAR(1)";
			}
			else if (tType == typeof(DateTime))
			{
				return "DATETIME2(7)";
			}
			else if (tType == typeof(decimal))
			{
				// DECIMAL(28,10) holds 28 digits with 10 after the point, leaving room for 18
				// whole digits.
				return "DECIMAL(28,10)";
			}
			else if (tType == typeof(double))
			{
				return "FLOAT";
			}
			else if (tType == typeof(float))
			{
				return "REAL";
			}
			else if (tType == typeof(Guid))
			{
				return "UNIQUEIDENTIFIER";
			}
			else if (tType == typeof(short))
			{
				return "SMALLINT";
			}
			else if (tType == typeof(int))
			{
				return "INT";
			}
			else if (tType == typeof(long))
			{
				return "BIGINT";
			}
			else if (tType == typeof(string))
			{
				return "NVARCHAR(MAX)";
			}
			else
			{
				throw new InvalidCastException("Unsupported data type " + tType.Name + ".");
			}
		}
		#endregion
	}

	/// <summary>
	/// The list is created by InnerList on first use; Count reads the field directly, so it creates
	/// no list.
	/// </summary>
	public class SqlWebServiceParameterCollection : IEnumerable
	{
		private List<SqlParameter> _items;

		internal SqlWebServiceParameterCollection() { }

		public int Count => _items == null ? 0 : _items.Count;

		public SqlParameter Add(string parameterName, object value)
		{
			// Add with a value and AddWithValue build the same parameter, its type inferred from
			// the value.
			return Add(new SqlParameter(parameterName, value));
		}

		public SqlParameter AddWithValue(string parameterName, object value)
		{
			return Add(new SqlParameter(parameterName, value));
		}

		public SqlParameter Add(string parameterName, SqlDbType sqlDbType)
		{
			return Add(new SqlParameter(parameterName, sqlDbType));
		}

		public SqlParameter Add(SqlParameter value)
		{
			InnerList.Add(value);
			return value;
		}

		public void AddRange(SqlParameter[] values)
		{
			// A null array throws; null entries inside the array are added as they are.
			if (values == null)
			{
				throw new ArgumentNullException("values");
			}

			foreach (SqlParameter value in values)
			{
				InnerList.Add(value);
			}
		}

		public void Clear()
		{
			var innerList = InnerList;
			if (innerList != null)
			{
				innerList.Clear();
			}
		}

		public IEnumerator GetEnumerator()
		{
			return InnerList.GetEnumerator();
		}

		private List<SqlParameter> InnerList => _items ?? (_items = new List<SqlParameter>());

		private int CheckName(string parameterName)
		{
			int index = IndexOf(parameterName);
			if (index < 0)
			{
				throw new ArgumentOutOfRangeException("parameterName");
			}
			return index;
		}

		private static int IndexOf(IEnumerable items, string parameterName)
		{
			if (items != null)
			{
				int i = 0;
				foreach (SqlParameter parameter in items)
				{
					// Compares names ordinally while ignoring case and returns the first match's
					// position or -1, e.g. "@ID" finds a parameter named "@id".
					if (String.Equals(parameterName, parameter.ParameterName, StringComparison.OrdinalIgnoreCase))
					{
						return i;
					}
					++i;
				}
			}
			return -1;
		}

		public int IndexOf(string parameterName)
		{
			return IndexOf(InnerList, parameterName);
		}

		/// <summary>
		/// Matches by reference, not by name, so a separate parameter object with the same name and
		/// value returns -1.
		/// </summary>
		public int IndexOf(SqlParameter value)
		{
			if (value != null)
			{
				var innerList = InnerList;
				if (null != innerList)
				{
					int count = innerList.Count;
					for (int i = 0; i < count; ++i)
					{
						if (value == innerList[i])
						{
							return i;
						}
					}
				}
			}
			return -1;
		}

		private void RangeCheck(int index)
		{
			// Valid indexes run from 0 to Count - 1, so an empty collection rejects every index.
			if ((index < 0) || (Count <= index))
			{
				throw new ArgumentOutOfRangeException("index");
			}
		}

		/// <summary>
		/// Removing a parameter that is not in the collection does nothing, while RemoveAt throws
		/// for a missing index or name.
		/// </summary>
		public void Remove(SqlParameter value)
		{
			int index = IndexOf(value);
			if (-1 != index)
			{
				RemoveIndex(index);
			}
		}

		public void RemoveAt(int index)
		{
			RangeCheck(index);
			RemoveIndex(index);
		}

		public void RemoveAt(string parameterName)
		{
			// Throws ArgumentOutOfRangeException when no parameter has the name; otherwise removes
			// the first case-insensitive match.
			RemoveIndex(CheckName(parameterName));
		}

		private void RemoveIndex(int index)
		{
			var innerList = InnerList;
			innerList.RemoveAt(index);
		}

		private static Type ItemType = typeof(SqlParameter);
	}
}
