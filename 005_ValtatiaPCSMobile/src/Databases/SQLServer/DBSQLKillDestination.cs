/*
 * Looks up a kill destination's ID by its code and inserts new destination rows, returning the
 * identity the database assigns. GetIDOrCreate joins the two: it looks up the code on its own
 * connection and, when no row is found, calls Insert with only the code, the name and the active
 * flag set. Methods taking a connection string open and close a connection on each call, while
 * GetIDAsync and InsertAsync run on a connection the caller supplies. Lookups match the code with
 * LIKE and return -1 when no row is found.
 */
using System;
using SqlConnection = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlConnection;
using SqlCommand = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlCommand;
using SqlDataReader = Valtatia.PCS.Mobile.Databases.SQLServer.WebService.SqlDataReader;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
	/// <summary>
	/// Has no fields and only static methods, so calls share no state beyond the database itself.
	/// </summary>
	public class DBSQLKillDestination
	{
		/// <summary>
		/// Gets the destination id using the destination code
		/// </summary>
		public static int GetID(string strConnection, string strDestrinationCode)
		{
			// -1 is returned when no destination has a matching code.
			int intResult = -1;
			try
			{
				
				using (SqlConnection scConnection = new SqlConnection(strConnection))
				{
					scConnection.Open();
					// LIKE treats % and _ in the code as wildcards, so such a code can match other
					// destinations. With no ORDER BY, the server decides which of several matches
					// comes first.
					using (SqlCommand scCommand = new SqlCommand("SELECT fldKillDestinationID FROM KillDestination WHERE (fldKillDestinationCode LIKE @fldKillDestinationCode)", scConnection))
					{
						scCommand.Parameters.Add("@fldKillDestinationCode", SqlDbType.NVarChar).Value = strDestrinationCode;

						using (SqlDataReader sfReader = scCommand.ExecuteReader())
						{
							try
							{
								// The loop reads at most one row and then breaks, so only the
								// first match's ID is kept.
								while (sfReader.Read())
								{
									intResult = Converters.ConvertToInteger(sfReader["fldKillDestinationID"].ToString());
									break;
								}
							}
							finally
							{
								// Always call Close when done reading.
								sfReader.Close();
							}
						}
					}
					scConnection.Close();
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return intResult;
		}

		/// <summary>
		/// Gets the destination id using the destination code
		/// </summary>
		/// <param name="scConnection">db connection</param>
		/// <param name="strDestrinationCode">destination code</param>
		public static async Task<int> GetIDAsync(SqlConnection scConnection, string strDestrinationCode)
		{
			// Runs the same lookup as GetID on the caller's connection, which is not opened or
			// closed here; -1 again means no match.
			int intResult = -1;

			string spSql = "SELECT fldKillDestinationID FROM KillDestination WHERE (fldKillDestinationCode LIKE @fldKillDestinationCode);";
			using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
			{
				scCommand.Parameters.Add("@fldKillDestinationCode", SqlDbType.NVarChar).Value = strDestrinationCode;

				using (SqlDataReader sfReader = await scCommand.ExecuteReaderAsync())
				{
					try
					{
						// Read is called synchronously, even though the reader was obtained with
						// an awaited call.
						while (sfReader.Read())
						{
							intResult = Converters.ConvertToInteger(sfReader["fldKillDestinationID"].ToString());
							break;
						}
					}
					finally
					{
						sfReader.Close();
					}
				}
			}
			return intResult;
		}

		/// <summary>
		/// Returns the existing ID for the code, or inserts a destination and returns its new ID.
		/// </summary>
		public static int GetIDOrCreate(string strConnection, string strDestrinationCode, string strDestinationDesc)
		{
			int IntResult = -1;
			

			// Unlike GetID, this method has no catch block, so errors from the lookup or the
			// insert reach the caller directly.
			using (SqlConnection scConnection = new SqlConnection(strConnection))
			{
				scConnection.Open();
				using (SqlCommand scCommand = new SqlCommand("SELECT fldKillDestinationID FROM KillDestination WHERE (fldKillDestinationCode LIKE @fldKillDestinationCode)", scConnection))
				{
					scCommand.Parameters.Add("@fldKillDestinationCode", SqlDbType.NVarChar).Value = strDestrinationCode;

					using (SqlDataReader sfReader = scCommand.ExecuteReader())
					{
						try
						{
							while (sfReader.Read())
							{
								IntResult = Converters.ConvertToInteger(sfReader["fldKillDestinationID"].ToString());
								break;
							}
						}
						finally
						{
							// Always call Close when done reading.
							sfReader.Close();
						}
					}
				}
				scConnection.Close();
			}

			// A negative result means the lookup found no row, since -1 is the only value set
			// without one. The insert then runs on a separate connection, which Insert opens after
			// this one has closed.
			if (IntResult < 0)
			{	// New destination code - insert new destination record
				// Only the code, the name and active (true) are set; the address, contact and
				// other text fields go in as empty strings.
				IntResult = Insert(strConnection, strDestrinationCode, strDestinationDesc, "", "", "", "", "", true, "", "", "", "", "", "");
				
			}

			return IntResult;
		}

		
		/// <summary>
		/// Inserts one destination on its own connection and returns the identity value the new row
		/// received.
		/// </summary>
		public static int Insert(string strConnection, string strfldKillDestinationCode, string strfldKillDestinationName, string strfldKillDestinationAddress, string strfldKillDestinationCity, string strfldKillDestinationState, string strfldKillDestinationPostcode, string strfldKillDestinationTel, bool blnfldKillDestinationActive, string strfldKillDestinationFax, string strfldKillDestinationEmail, string strfldKillDestinationWeb, string strfldKillDestinationABN, string strfldKillDestinationContact1, string strfldKillDestinationContact2)
		{
			int intResult;
			try
			{
				// SELECT SCOPE_IDENTITY() in the same batch returns the identity created by this
				// INSERT, so ExecuteScalar yields the new ID without a second query.
				string spSql = "INSERT INTO [KillDestination] ([fldKillDestinationCode], [fldKillDestinationName], [fldKillDestinationAddress], [fldKillDestinationCity], [fldKillDestinationState], [fldKillDestinationPostcode], [fldKillDestinationTel], [fldKillDestinationActive], [fldKillDestinationFax], [fldKillDestinationEmail], [fldKillDestinationWeb], [fldKillDestinationABN], [fldKillDestinationContact1], [fldKillDestinationContact2]) VALUES (@fldKillDestinationCode, @fldKillDestinationName, @fldKillDestinationAddress, @fldKillDestinationCity, @fldKillDestinationState, @fldKillDestinationPostcode, @fldKillDestinationTel, @fldKillDestinationActive, @fldKillDestinationFax, @fldKillDestinationEmail, @fldKillDestinationWeb, @fldKillDestinationABN, @fldKillDestinationContact1, @fldKillDestinationContact2); SELECT SCOPE_IDENTITY();";

				using (SqlConnection scConnection = new SqlConnection(strConnection))
				{
					scConnection.Open();
					using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
					{
						scCommand.CommandTimeout = 30;
						scCommand.Parameters.Add("@fldKillDestinationCode", SqlDbType.NVarChar).Value = strfldKillDestinationCode;
						scCommand.Parameters.Add("@fldKillDestinationName", SqlDbType.NVarChar).Value = strfldKillDestinationName;
						scCommand.Parameters.Add("@fldKillDestinationAddress", SqlDbType.NVarChar).Value = strfldKillDestinationAddress;
						scCommand.Parameters.Add("@fldKillDestinationCity", SqlDbType.NVarChar).Value = strfldKillDestinationCity;
						scCommand.Parameters.Add("@fldKillDestinationState", SqlDbType.NVarChar).Value = strfldKillDestinationState;
						scCommand.Parameters.Add("@fldKillDestinationPostcode", SqlDbType.NVarChar).Value = strfldKillDestinationPostcode;
						scCommand.Parameters.Add("@fldKillDestinationTel", SqlDbType.NVarChar).Value = strfldKillDestinationTel;
						// Active is the one Bit parameter; every other value is sent as NVarChar.
						scCommand.Parameters.Add("@fldKillDestinationActive", SqlDbType.Bit).Value = blnfldKillDestinationActive;
						scCommand.Parameters.Add("@fldKillDestinationFax", SqlDbType.NVarChar).Value = strfldKillDestinationFax;
						scCommand.Parameters.Add("@fldKillDestinationEmail", SqlDbType.NVarChar).Value = strfldKillDestinationEmail;
						scCommand.Parameters.Add("@fldKillDestinationWeb", SqlDbType.NVarChar).Value = strfldKillDestinationWeb;
						scCommand.Parameters.Add("@fldKillDestinationABN", SqlDbType.NVarChar).Value = strfldKillDestinationABN;
						scCommand.Parameters.Add("@fldKillDestinationContact1", SqlDbType.NVarChar).Value = strfldKillDestinationContact1;
						scCommand.Parameters.Add("@fldKillDestinationContact2", SqlDbType.NVarChar).Value = strfldKillDestinationContact2;
							
						// SCOPE_IDENTITY returns a numeric rather than an int, so the scalar goes
						// through its string form to Converters.ConvertToInteger.
						intResult = Converters.ConvertToInteger(scCommand.ExecuteScalar().ToString());
					}
					scConnection.Close();
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}

			return intResult;
		}

		
		/// <summary>
		/// Runs the same insert as Insert, but on the caller's connection, which is left open, and
		/// awaits the scalar. There is no catch block, so failures reach the caller as thrown.
		/// </summary>
		public static async Task<int> InsertAsync(SqlConnection scConnection, string strfldKillDestinationCode, string strfldKillDestinationName, string strfldKillDestinationAddress, string strfldKillDestinationCity, string strfldKillDestinationState, string strfldKillDestinationPostcode, string strfldKillDestinationTel, bool blnfldKillDestinationActive, string strfldKillDestinationFax, string strfldKillDestinationEmail, string strfldKillDestinationWeb, string strfldKillDestinationABN, string strfldKillDestinationContact1, string strfldKillDestinationContact2)
		{
			int intResult;
			string spSql = "INSERT INTO [KillDestination] ([fldKillDestinationCode], [fldKillDestinationName], [fldKillDestinationAddress], [fldKillDestinationCity], [fldKillDestinationState], [fldKillDestinationPostcode], [fldKillDestinationTel], [fldKillDestinationActive], [fldKillDestinationFax], [fldKillDestinationEmail], [fldKillDestinationWeb], [fldKillDestinationABN], [fldKillDestinationContact1], [fldKillDestinationContact2]) VALUES (@fldKillDestinationCode, @fldKillDestinationName, @fldKillDestinationAddress, @fldKillDestinationCity, @fldKillDestinationState, @fldKillDestinationPostcode, @fldKillDestinationTel, @fldKillDestinationActive, @fldKillDestinationFax, @fldKillDestinationEmail, @fldKillDestinationWeb, @fldKillDestinationABN, @fldKillDestinationContact1, @fldKillDestinationContact2); SELECT SCOPE_IDENTITY();";

			using (SqlCommand scCommand = new SqlCommand(spSql, scConnection))
			{
				scCommand.CommandTimeout = 30;
				scCommand.Parameters.Add("@fldKillDestinationCode", SqlDbType.NVarChar).Value = strfldKillDestinationCode;
				scCommand.Parameters.Add("@fldKillDestinationName", SqlDbType.NVarChar).Value = strfldKillDestinationName;
				scCommand.Parameters.Add("@fldKillDestinationAddress", SqlDbType.NVarChar).Value = strfldKillDestinationAddress;
				scCommand.Parameters.Add("@fldKillDestinationCity", SqlDbType.NVarChar).Value = strfldKillDestinationCity;
				scCommand.Parameters.Add("@fldKillDestinationState", SqlDbType.NVarChar).Value = strfldKillDestinationState;
				scCommand.Parameters.Add("@fldKillDestinationPostcode", SqlDbType.NVarChar).Value = strfldKillDestinationPostcode;
				scCommand.Parameters.Add("@fldKillDestinationTel", SqlDbType.NVarChar).Value = strfldKillDestinationTel;
				scCommand.Parameters.Add("@fldKillDestinationActive", SqlDbType.Bit).Value = blnfldKillDestinationActive;
				scCommand.Parameters.Add("@fldKillDestinationFax", SqlDbType.NVarChar).Value = strfldKillDestinationFax;
				scCommand.Parameters.Add("@fldKillDestinationEmail", SqlDbType.NVarChar).Value = strfldKillDestinationEmail;
				scCommand.Parameters.Add("@fldKillDestinationWeb", SqlDbType.NVarChar).Value = strfldKillDestinationWeb;
				scCommand.Parameters.Add("@fldKillDestinationABN", SqlDbType.NVarChar).Value = strfldKillDestinationABN;
				scCommand.Parameters.Add("@fldKillDestinationContact1", SqlDbType.NVarChar).Value = strfldKillDestinationContact1;
				scCommand.Parameters.Add("@fldKillDestinationContact2", SqlDbType.NVarChar).Value = strfldKillDestinationContact2;

				// The parentheses make ToString apply to the awaited result, not to the Task.
				intResult = Converters.ConvertToInteger((await scCommand.ExecuteScalarAsync()).ToString());
			}
			return intResult;
		}
    }
}
