/*
 * Moves a DataTable's rows into a SQL Server table in bulk. It can insert them as new rows and
 * return chosen columns of the inserted rows, or update existing rows matched on key columns. Each
 * entry point first checks whether the connection wraps a live database connection. If it does, it
 * creates a #Source temporary table shaped like the DataTable, bulk-copies the rows into it, runs
 * a generated INSERT…SELECT or UPDATE…JOIN against the destination, then drops #Source. If it does
 * not, it packs column names, type names and row values into a request for the web service's
 * api/BulkInsert or api/BulkUpdate endpoint. The generated SQL names destination columns with the
 * DataTable's own column names, so these must match.
 */
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Valtatia.PCS.Mobile.Databases.SQLServer.WebService
{
	/// <summary>
	/// Every operation comes as a pair of overloads that differ only in passing a SqlTransaction to
	/// each command they run.
	/// </summary>
	internal static class SqlBulkOperations
	{
		/// <summary>
		/// Returns one row per inserted row, holding the return columns (by default the ID
		/// columns), so generated key values can be read back. Example: source columns Id, Name and
		/// Qty, with astrIDColumns ["Id"] and the flag false, inserts Name and Qty and returns the
		/// new Id values.
		/// </summary>
		internal static DataTable BulkInsert(SqlConnection scConnection, string strDestTable, string[] astrIDColumns, string[] astrReturnColumns, DataTable dtSource, bool blnIncludeSourceIDsInInsert = false)
		{
			// A non-null m_scRealConnection means the SQL runs directly on this connection;
			// otherwise every step goes to the web service, using only the connection string.
			if (scConnection.m_scRealConnection != null)
			{
				DataTable dtResult = new DataTable(strDestTable);
				List<string> lstInsertColumns = new List<string>();
				// #Source lives per session, so it is created fresh on each call and dropped
				// in the finally block. If a drop were skipped, the next CREATE on the same
				// connection would fail because the name already exists. A failed CREATE leaves
				// nothing to drop, so it stands before the try.
				CreateTable(scConnection, "#Source", dtSource);
				try
				{
					BulkCopy(scConnection, "#Source", dtSource);
					// When true, the ID columns are copied into the destination too. When false,
					// astrIDColumns is read by Contains, so it must not be null.
					if (blnIncludeSourceIDsInInsert)
					{
						lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Select(dcCol => dcCol.ColumnName).ToList();
					}
					else
					{
						lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Where(dcCol => !astrIDColumns.Contains(dcCol.ColumnName)).Select(dcCol => dcCol.ColumnName).ToList();
					}
					// A null astrReturnColumns falls back to the ID columns. An empty array
					// instead suppresses the OUTPUT clause, and the returned table has no rows.
					if (astrReturnColumns == null)
					{
						astrReturnColumns = astrIDColumns;
					}
					// #Source holds every source column, but the INSERT selects only
					// lstInsertColumns, so excluded ID columns are bulk-copied and then ignored.
					dtResult = InsertFrom(scConnection, strDestTable, dtSource, astrReturnColumns, lstInsertColumns.ToArray(), "#Source");
				}
				finally
				{
					DropTable(scConnection, "#Source");
				}
				return dtResult;
			}
			else
			{
				// The web path sends only the insert columns, so the service never sees excluded
				// ID values.
				List<string> lstInsertColumns = new List<string>();
				if (blnIncludeSourceIDsInInsert)
				{
					lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Select(dcCol => dcCol.ColumnName).ToList();
				}
				else
				{
					lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Where(dcCol => !astrIDColumns.Contains(dcCol.ColumnName)).Select(dcCol => dcCol.ColumnName).ToList();
				}
				// lstInsertColumns acts as a filter. Values keep dtSource's column order and are
				// not reordered to match the list.
				var (strSourceColumnNames, strSourceColumnTypes, lstSourceRows) = DataTableToRequest(dtSource, lstInsertColumns.ToArray());
				if (astrReturnColumns == null)
				{
					astrReturnColumns = astrIDColumns;
				}
				var lgRequest = new SqlWebServiceRequestor.SqlWebServiceBulkInsertRequest
				{
					ApiKey = AppSettings.Instance.SQLWebServiceKey,
					ConnectionString = scConnection.m_strConnectionString,
					DestTable = strDestTable,
					SourceColumnNames = strSourceColumnNames,
					SourceColumnTypes = strSourceColumnTypes,
					SourceRows = lstSourceRows,
					ReturnColumnNames = astrReturnColumns
				};
				var lgResponse = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceBulkInsertResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/BulkInsert", lgRequest);
				// The response is turned back into a DataTable whose column types come from the
				// service's type names.
				return ResultToDataTable(lgResponse.ColumnNames, lgResponse.ColumnTypes, lgResponse.Rows, null);
			}
		}
		/// <summary>
		/// Same as the overload above, except the temp table, copy, insert and drop all join
		/// stTransaction. A rollback therefore also undoes the insert.
		/// </summary>
		internal static DataTable BulkInsert(SqlConnection scConnection, SqlTransaction stTransaction, string strDestTable, string[] astrIDColumns, string[] astrReturnColumns, DataTable dtSource, bool blnIncludeSourceIDsInInsert = false)
		{
			if (scConnection.m_scRealConnection != null)
			{
				DataTable dtResult = new DataTable(strDestTable);
				List<string> lstInsertColumns = new List<string>();
				// #Source is created inside the transaction, so the finally-block drop must use
				// the same transaction.
				CreateTable(scConnection, stTransaction, "#Source", dtSource);
				try
				{
					BulkCopy(scConnection, stTransaction, "#Source", dtSource);
					if (blnIncludeSourceIDsInInsert)
					{
						lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Select(dcCol => dcCol.ColumnName).ToList();
					}
					else
					{
						lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Where(dcCol => !astrIDColumns.Contains(dcCol.ColumnName)).Select(dcCol => dcCol.ColumnName).ToList();
					}
					if (astrReturnColumns == null)
					{
						astrReturnColumns = astrIDColumns;
					}
					dtResult = InsertFrom(scConnection, stTransaction, strDestTable, dtSource, astrReturnColumns, lstInsertColumns.ToArray(), "#Source");
				}
				finally
				{
					DropTable(scConnection, stTransaction, "#Source");
				}
				return dtResult;
			}
			else
			{
				List<string> lstInsertColumns = new List<string>();
				if (blnIncludeSourceIDsInInsert)
				{
					lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Select(dcCol => dcCol.ColumnName).ToList();
				}
				else
				{
					lstInsertColumns = dtSource.Columns.Cast<DataColumn>().Where(dcCol => !astrIDColumns.Contains(dcCol.ColumnName)).Select(dcCol => dcCol.ColumnName).ToList();
				}
				var (strSourceColumnNames, strSourceColumnTypes, lstSourceRows) = DataTableToRequest(dtSource, lstInsertColumns.ToArray());
				if (astrReturnColumns == null)
				{
					astrReturnColumns = astrIDColumns;
				}
				var lgRequest = new SqlWebServiceRequestor.SqlWebServiceBulkInsertRequest
				{
					ApiKey = AppSettings.Instance.SQLWebServiceKey,
					ConnectionString = scConnection.m_strConnectionString,
					DestTable = strDestTable,
					SourceColumnNames = strSourceColumnNames,
					SourceColumnTypes = strSourceColumnTypes,
					SourceRows = lstSourceRows,
					ReturnColumnNames = astrReturnColumns
				};
				var lgResponse = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceBulkInsertResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/BulkInsert", lgRequest);
				return ResultToDataTable(lgResponse.ColumnNames, lgResponse.ColumnTypes, lgResponse.Rows, null);
			}
		}
		/// <summary>
		/// Returns the number of destination rows changed, as reported by the UPDATE or by the
		/// service.
		/// </summary>
		internal static int BulkUpdate(SqlConnection scConnection, string strDestTable, string[] astrIDColumns, DataTable dtSource)
		{
			if (scConnection.m_scRealConnection != null)
			{
				List<string> lstUpdateColumns;
				CreateTable(scConnection, "#Source", dtSource);
				try
				{
					BulkCopy(scConnection, "#Source", dtSource);
					// Every column that is not a key becomes a SET target. If dtSource holds only
					// key columns, the SET list is empty and the generated UPDATE is not valid
					// SQL.
					lstUpdateColumns = new List<string>();
					foreach (DataColumn dcCol in dtSource.Columns)
					{
						if (!astrIDColumns.Contains(dcCol.ColumnName))
						{
							lstUpdateColumns.Add(dcCol.ColumnName);
						}
					}
					// The return happens inside try, so the finally-block drop still runs before
					// the count reaches the caller.
					return UpdateFrom(scConnection, strDestTable, astrIDColumns, lstUpdateColumns.ToArray(), "#Source");
				}
				finally
				{
					DropTable(scConnection, "#Source");
				}
			}
			else
			{
				// Unlike the insert path, all columns are sent, keys included, because the service
				// needs the keys as JoinColumnNames to match rows.
				var (strSourceColumnNames, strSourceColumnTypes, lstSourceRows) = DataTableToRequest(dtSource, null);
				var lgRequest = new SqlWebServiceRequestor.SqlWebServiceBulkUpdateRequest
				{
					ApiKey = AppSettings.Instance.SQLWebServiceKey,
					ConnectionString = scConnection.m_strConnectionString,
					DestTable = strDestTable,
					SourceColumnNames = strSourceColumnNames,
					SourceColumnTypes = strSourceColumnTypes,
					SourceRows = lstSourceRows,
					JoinColumnNames = astrIDColumns
				};
				var lgResponse = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceBulkUpdateResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/BulkUpdate", lgRequest);
				return lgResponse.RowsAffected;
			}
		}
		internal static int BulkUpdate(SqlConnection scConnection, SqlTransaction stTransaction, string strDestTable, string[] astrIDColumns, DataTable dtSource)
		{
			if (scConnection.m_scRealConnection != null)
			{
				List<string> lstUpdateColumns;
				CreateTable(scConnection, stTransaction, "#Source", dtSource);
				try
				{
					BulkCopy(scConnection, stTransaction, "#Source", dtSource);
					lstUpdateColumns = new List<string>();
					foreach (DataColumn dcCol in dtSource.Columns)
					{
						if (!astrIDColumns.Contains(dcCol.ColumnName))
						{
							lstUpdateColumns.Add(dcCol.ColumnName);
						}
					}
					return UpdateFrom(scConnection, stTransaction, strDestTable, astrIDColumns, lstUpdateColumns.ToArray(), "#Source");
				}
				finally
				{
					DropTable(scConnection, stTransaction, "#Source");
				}
			}
			else
			{
				var (strSourceColumnNames, strSourceColumnTypes, lstSourceRows) = DataTableToRequest(dtSource, null);
				var lgRequest = new SqlWebServiceRequestor.SqlWebServiceBulkUpdateRequest
				{
					ApiKey = AppSettings.Instance.SQLWebServiceKey,
					ConnectionString = scConnection.m_strConnectionString,
					DestTable = strDestTable,
					SourceColumnNames = strSourceColumnNames,
					SourceColumnTypes = strSourceColumnTypes,
					SourceRows = lstSourceRows,
					JoinColumnNames = astrIDColumns
				};
				var lgResponse = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceBulkUpdateResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/BulkUpdate", lgRequest);
				return lgResponse.RowsAffected;
			}
		}
		/// <summary>
		/// Returns the three parallel pieces a web-service request needs: names, type names and
		/// per-row value arrays, all in dtSource column order. Example: columns Id, Name and Qty
		/// with astrOnlyFields ["Qty","Name","Missing"] give names [Name, Qty] and one [name, qty]
		/// array per row.
		/// </summary>
		internal static (string[] SourceColumnNames, string[] SourceColumnTypes, List<object[]> SourceRows) DataTableToRequest(DataTable dtSource, string[] astrOnlyFields = null)
		{
			List<string> lstSourceColumnNames = new List<string>();
			List<string> lstSourceColumnTypes = new List<string>();
			List<object[]> lstSourceRows = new List<object[]>();
			if (astrOnlyFields == null)
			{
				foreach (DataColumn dcCol in dtSource.Columns)
				{
					lstSourceColumnNames.Add(dcCol.ColumnName);
					lstSourceColumnTypes.Add(SqlWebServiceDataConversion.GetDataTypeName(dcCol.DataType));
				}
				foreach (DataRow drRow in dtSource.Rows)
				{
					lstSourceRows.Add(drRow.ItemArray);
				}
			}
			else
			{
				// Requested names absent from dtSource are silently dropped, so a misspelt field
				// simply disappears from the request.
				List<string> lstOnlyColumns = new List<string>();
				foreach (string strOnlyField in astrOnlyFields)
				{
					if (dtSource.Columns.Contains(strOnlyField))
					{
						lstOnlyColumns.Add(strOnlyField);
					}
				}
				// The loop runs over the table's columns rather than the requested names, so
				// duplicates in astrOnlyFields are not repeated and the order follows the table.
				foreach (DataColumn dcCol in dtSource.Columns)
				{
					if (lstOnlyColumns.Contains(dcCol.ColumnName))
					{
						lstSourceColumnNames.Add(dcCol.ColumnName);
						lstSourceColumnTypes.Add(SqlWebServiceDataConversion.GetDataTypeName(dcCol.DataType));
					}
				}
				// Each row array is built with the same column test as the name list, so element i
				// always lines up with column name i.
				foreach (DataRow drRow in dtSource.Rows)
				{
					List<object> lstItems = new List<object>();
					foreach (DataColumn dcCol in dtSource.Columns)
					{
						if (lstOnlyColumns.Contains(dcCol.ColumnName))
						{
							lstItems.Add(drRow[dcCol]);
						}
					}
					lstSourceRows.Add(lstItems.ToArray());
				}
			}
			return (lstSourceColumnNames.ToArray(), lstSourceColumnTypes.ToArray(), lstSourceRows);
		}
		/// <summary>
		/// Rebuilds a DataTable from parallel name and type arrays. astrTypes needs at least as
		/// many entries as astrNames, and no row may hold more values than there are columns.
		/// </summary>
		internal static DataTable ResultToDataTable(string[] astrNames, string[] astrTypes, List<object[]> lstRows, string strTableName)
		{
			DataTable dtResult = new DataTable(strTableName);
			for (int i = 0; i < astrNames.Length; i++)
			{
				dtResult.Columns.Add(astrNames[i], SqlWebServiceDataConversion.GetDataType(astrTypes[i]));
			}
			foreach (object[] oItems in lstRows)
			{
				for (int i = 0; i < oItems.Length; i++)
				{
					// Null values are replaced in place, so the caller's row arrays are modified
					// and each missing value is stored as DBNull in the table.
					if (oItems[i] == null)
					{
						oItems[i] = DBNull.Value;
					}
				}
				dtResult.Rows.Add(oItems);
			}
			return dtResult;
		}
		/// <summary>
		/// Builds the CREATE TABLE text from every column of dtTable, in order. The bulk copy can
		/// then map each column by name.
		/// </summary>
		private static void CreateTable(SqlConnection scConnection, string strTableName, DataTable dtTable)
		{
			List<string> lstFields = new List<string>();
			foreach (DataColumn dcCol in dtTable.Columns)
			{
				lstFields.Add(GetFieldCreateFromDataColumn(dcCol));
			}
			using (SqlCommand scmCmd = new SqlCommand($"CREATE TABLE [{strTableName}] ({string.Join(", ", lstFields)})", scConnection))
			{
				scmCmd.ExecuteNonQuery();
			}
		}
		private static void CreateTable(SqlConnection scConnection, SqlTransaction stTransaction, string strTableName, DataTable dtTable)
		{
			List<string> lstFields = new List<string>();
			foreach (DataColumn dcCol in dtTable.Columns)
			{
				lstFields.Add(GetFieldCreateFromDataColumn(dcCol));
			}
			using (SqlCommand scmCmd = new SqlCommand($"CREATE TABLE [{strTableName}] ({string.Join(", ", lstFields)})", scConnection, stTransaction))
			{
				scmCmd.ExecuteNonQuery();
			}
		}
		private static string BuildTableVar(string strVariableName, DataTable dtTable, string[] astrFields)
		{
			List<string> lstFields = new List<string>();
			foreach (string strField in astrFields)
			{
				// The type comes from the source column, not from the destination table. The
				// OUTPUT values must therefore fit the source column's type.
				DataColumn dcCol = dtTable.Columns[strField];
				lstFields.Add($"[{dcCol.ColumnName}] {SqlWebServiceDataConversion.GetSqlTypeString(dcCol.DataType)}" + (dcCol.AllowDBNull ? string.Empty : " NOT NULL"));
			}
			return $"DECLARE {strVariableName} TABLE({string.Join(", ", lstFields)}); ";
		}
		private static void BulkCopy(SqlConnection scConnection, string strDestTable, DataTable dtInsert)
		{
			using (SqlBulkCopy sbcCopy = new SqlBulkCopy(scConnection))
			{
				sbcCopy.BatchSize = 1000;
				// Set the destination table name to the table name we created previously.
				sbcCopy.DestinationTableName = $"[{strDestTable}]";
				// Match columns to all columns passed in from the source.
				foreach (DataColumn dcCol in dtInsert.Columns)
				{
					// #Source was built from this same DataTable, so a same-name mapping matches
					// every column one to one.
					sbcCopy.ColumnMappings.Add(dcCol.ColumnName, dcCol.ColumnName);
				}
				// Write the collection to the destination table.
				sbcCopy.WriteToServer(dtInsert);
			}
		}
		private static void BulkCopy(SqlConnection scConnection, SqlTransaction stTransaction, string strDestTable, DataTable dtInsert)
		{
			using (SqlBulkCopy sbcCopy = new SqlBulkCopy(scConnection, stTransaction))
			{
				sbcCopy.BatchSize = 1000;
				// Set the destination table name to the table name we created previously.
				sbcCopy.DestinationTableName = $"[{strDestTable}]";
				// Match columns to all columns passed in from the source.
				foreach (DataColumn dcCol in dtInsert.Columns)
				{
					sbcCopy.ColumnMappings.Add(dcCol.ColumnName, dcCol.ColumnName);
				}
				// Write the collection to the destination table.
				sbcCopy.WriteToServer(dtInsert);
			}
		}
		private static DataTable InsertFrom(SqlConnection scConnection, string strTable, DataTable dtTable, string[] astrReturnFields, string[] astrFields, string strSourceTable)
		{
			DataTable dtReturn = new DataTable(strTable);
			string strSql = GenerateBulkInsertSql(strSourceTable, strTable, dtTable, astrFields, astrReturnFields);
			using (SqlCommand scmCmd = new SqlCommand(strSql, scConnection))
			{
				using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scmCmd))
				{
					// DECLARE and INSERT…OUTPUT INTO return no rowset, so the only rowset Fill
					// receives is the final SELECT from @Output. When no return fields are given,
					// there is none, and dtReturn stays empty.
					sdaAdapter.Fill(dtReturn);
				}
			}
			return dtReturn;
		}
		private static DataTable InsertFrom(SqlConnection scConnection, SqlTransaction stTransaction, string strTable, DataTable dtTable, string[] astrReturnFields, string[] astrFields, string strSourceTable)
		{
			DataTable dtReturn = new DataTable(strTable);
			string strSql = GenerateBulkInsertSql(strSourceTable, strTable, dtTable, astrFields, astrReturnFields);
			using (SqlCommand scmCmd = new SqlCommand(strSql, scConnection, stTransaction))
			{
				using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scmCmd))
				{
					sdaAdapter.Fill(dtReturn);
				}
			}
			return dtReturn;
		}
		/// <summary>
		/// Returns the count ExecuteNonQuery gives for the generated UPDATE, which is the number of
		/// destination rows joined to #Source.
		/// </summary>
		public static int UpdateFrom(SqlConnection scConnection, string strTable, string[] astrIDFields, string[] astrFields, string strSourceTable)
		{
			string strSql = GenerateBulkUpdateSql(strSourceTable, strTable, astrFields, astrIDFields);
			using (SqlCommand scmCmd = new SqlCommand(strSql, scConnection))
			{
				return scmCmd.ExecuteNonQuery();
			}
		}
		public static int UpdateFrom(SqlConnection scConnection, SqlTransaction stTransaction, string strTable, string[] astrIDFields, string[] astrFields, string strSourceTable)
		{
			string strSql = GenerateBulkUpdateSql(strSourceTable, strTable, astrFields, astrIDFields);
			using (SqlCommand scmCmd = new SqlCommand(strSql, scConnection, stTransaction))
			{
				return scmCmd.ExecuteNonQuery();
			}
		}
		/// <summary>
		/// The name is concatenated without brackets, unlike CREATE TABLE. It is always "#Source"
		/// here, which needs none.
		/// </summary>
		private static void DropTable(SqlConnection scConnection, string strTableName)
		{
			using (SqlCommand scmDrop = new SqlCommand("DROP TABLE " + strTableName, scConnection))
			{
				scmDrop.ExecuteNonQuery();
			}
		}
		private static void DropTable(SqlConnection scConnection, SqlTransaction stTransaction, string strTableName)
		{
			using (SqlCommand scmDrop = new SqlCommand("DROP TABLE " + strTableName, scConnection, stTransaction))
			{
				scmDrop.ExecuteNonQuery();
			}
		}
		/// <summary>
		/// Produces one column definition. For example, an Int32 column "Id" that disallows nulls
		/// gives "[Id] &lt;int type&gt; NOT NULL", with the type text taken from GetSqlTypeString.
		/// An AutoIncrement column gets no IDENTITY, so the bulk copy keeps the rows' own IDs.
		/// </summary>
		private static string GetFieldCreateFromDataColumn(DataColumn dcColumn)
		{
			string strField = $"[{dcColumn.ColumnName}] {SqlWebServiceDataConversion.GetSqlTypeString(dcColumn.DataType)}";
			if (!dcColumn.AllowDBNull)
			{
				strField += " NOT NULL";
			}
			return strField;
		}
		private static string GenerateBulkInsertSql(string strSourceTable, string strDestTable, DataTable dtTable, string[] astrFields, string[] astrReturnFields)
		{
			string strSql = string.Empty;
			// All three return-field checks use the same test, so the declaration, OUTPUT clause
			// and final SELECT appear together or not at all.
			if (astrReturnFields != null && astrReturnFields.Length > 0)
			{
				strSql += BuildTableVar("@Output", dtTable, astrReturnFields);
			}
			strSql += $"INSERT INTO [{strDestTable}] ([" + string.Join("],[", astrFields) + "])\r\n";
			if (astrReturnFields != null && astrReturnFields.Length > 0)
			{
				// INSERTED holds each new row as written, so generated identity values can be
				// captured along with the inserted columns.
				strSql += $"OUTPUT [INSERTED].[" + string.Join("],[INSERTED].[", astrReturnFields) + $"] INTO @Output\r\n";
			}
			strSql += $"SELECT [" + string.Join("],[", astrFields) + "]\r\n";
			strSql += $"FROM [{strSourceTable}];";
			if (astrReturnFields != null && astrReturnFields.Length > 0)
			{
				strSql += $"SELECT * FROM @Output;";
			}
			return strSql;
		}
		/// <summary>
		/// Example: fields [Name, Qty] and join fields [Id] give "UPDATE d SET d.[Name] = s.[Name],
		/// d.[Qty] = s.[Qty] FROM [Orders] d INNER JOIN [#Source] s ON d.[Id] = s.[Id]".
		/// Destination rows with no matching source key are left untouched.
		/// </summary>
		private static string GenerateBulkUpdateSql(string strSourceTable, string strDestTable, string[] astrFields, string[] astrJoinFields)
		{
			string strSql = "UPDATE d\r\n";
			strSql += $"SET " + string.Join(",\r\n", astrFields.Select(f => $"d.[{f}] = s.[{f}]")) + "\r\n";
			strSql += $"FROM [{strDestTable}] d\r\n";
			// With several join fields, all must match, joined by AND. If #Source holds the same
			// key twice, a destination row is still updated once, from one of the matching rows.
			strSql += $"INNER JOIN [{strSourceTable}] s ON " + string.Join(" AND ", astrJoinFields.Select(f => $"d.[{f}] = s.[{f}]"));
			return strSql;
		}
	}
}
