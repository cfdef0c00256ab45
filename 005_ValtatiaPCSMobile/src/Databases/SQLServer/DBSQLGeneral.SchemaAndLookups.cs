using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Valtatia.Barcoding.Parsing;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
	/// <summary>
	/// The schema checks, resource runs and lookups the screens call on DBSQLGeneral.
	/// </summary>
	public partial class DBSQLGeneral
	{
		#region Schema

		public static async Task<bool> CheckColumnExistsAsync(SqlConnection scConnection, string strTableName, string strColumnName)
		{
			using (SqlCommand scCommand = new SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = @ColumnName;", scConnection))
			{
				scCommand.Parameters.Add("@TableName", SqlDbType.NVarChar).Value = strTableName;
				scCommand.Parameters.Add("@ColumnName", SqlDbType.NVarChar).Value = strColumnName;
				return Convert.ToInt32(await scCommand.ExecuteScalarAsync()) > 0;
			}
		}

		/// <summary>
		/// ALTER TABLE [strTableName] ADD [strColumnName] strType strNull (as AddColumn).
		/// </summary>
		public static async Task<int> AddColumnAsync(SqlConnection scConnection, string strTableName, string strColumnName, string strType, string strNull)
		{
			using (SqlCommand scCommand = new SqlCommand("ALTER TABLE [" + strTableName + "] ADD [" + strColumnName + "] " + strType + " " + strNull + ";", scConnection))
			{
				return await scCommand.ExecuteNonQueryAsync();
			}
		}

		/// <summary>
		/// Adds the column to the table unless the table has it already. True when it was added.
		/// </summary>
		public static async Task<bool> AddNonExistingColumn(string strConnection, string strTableName, string strColumnName, string strType, string strNull)
		{
			using (SqlConnection scConnection = new SqlConnection(strConnection))
			{
				await scConnection.OpenAsync();
				if (await CheckColumnExistsAsync(scConnection, strTableName, strColumnName))
					return false;
				await AddColumnAsync(scConnection, strTableName, strColumnName, strType, strNull);
				return true;
			}
		}

		/// <summary>
		/// Runs the SQL resource strID (RunSQLResource) on a connection of its own.
		/// </summary>
		public static async Task<int> RunSQLResourceAsync(string strConnection, string strID)
		{
			using (SqlConnection scConnection = new SqlConnection(strConnection))
			{
				await scConnection.OpenAsync();
				return await RunSQLResource(scConnection, strID);
			}
		}

		#endregion Schema

		#region Lookups

		/// <summary>
		/// The barcode a typed number stands for (PCS database), to go through
		/// BarcodeHelper.ParseBarcode as a scan would: for a pallet number, the pallet label
		/// (Converters.TempPalletBarcode) of an existing pallet; for a serial number, a GS1-128 carton
		/// label built from the carton's row (GTIN from its EAN, net weight, production date and the
		/// serial). Empty when no such pallet or carton exists.
		/// </summary>
		public static async Task<string> ProcessSerialNo(string strSerialNo, bool blnPalletID)
		{
			long lngNumber = (strSerialNo ?? string.Empty).Trim().ConvertToLong();
			if (lngNumber <= 0)
				return string.Empty;

			using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
			{
				await scConnection.OpenAsync();
				if (blnPalletID)
				{
					using (SqlCommand scCommand = new SqlCommand("SELECT COUNT(*) FROM [PALLET] WHERE [fldPalletID] = @PalletID;", scConnection))
					{
						scCommand.Parameters.Add("@PalletID", SqlDbType.BigInt).Value = lngNumber;
						if (Convert.ToInt32(await scCommand.ExecuteScalarAsync()) < 1)
							return string.Empty;
					}
					return Converters.TempPalletBarcode(lngNumber.ToString());
				}

				using (SqlCommand scCommand = new SqlCommand("SELECT [fldProductEAN], [fldTransactionNetWeight], [fldTransactionDateTime] FROM [TRANSACTION] WHERE [fldTransactionID] = @TransactionID;", scConnection))
				{
					scCommand.Parameters.Add("@TransactionID", SqlDbType.BigInt).Value = lngNumber;
					using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
					{
						if (!await sdrReader.ReadAsync())
							return string.Empty;
						string strGTIN = new EAN128 { GTIN = "0" + GetString(sdrReader, 0).PadRight(13, '0') }.Compile().Substring(2);
						int intWeight = (int)(GetDecimal(sdrReader, 1) * 100);
						DateTime dtDate = GetDateTime(sdrReader, 2);
						return $"01{strGTIN}3102{intWeight.ToString().PadLeft(6, '0')}13{dtDate:yyMMdd}21{lngNumber}";
					}
				}
			}
		}

		/// <summary>
		/// The kill's weight and the weights already taken from it, under the keys "KillWeight"
		/// (Kill.fldKillWeight), "BatchDetailsWeight" (sum of its BatchDetails rows) and
		/// "DeliveryWeight" (sum of its DELIVERYITEMS rows); each 0 when there is none.
		/// </summary>
		public static Dictionary<string, decimal> GetKillDeliveryBatchWeight(SqlConnection scConnection, long lngKillNumber)
		{
			const string strSQL = "SELECT ISNULL((SELECT SUM(fldKillWeight) FROM [Kill] WHERE fldKillNumber = @KillNumber), 0) AS KillWeight, "
				+ "ISNULL((SELECT SUM(fldBatchDetailsWeight) FROM [BatchDetails] WHERE fldKillNumber = @KillNumber), 0) AS BatchDetailsWeight, "
				+ "ISNULL((SELECT SUM(fldDeliveryWeight) FROM [DELIVERYITEMS] WHERE fldKillNumber = @KillNumber), 0) AS DeliveryWeight;";
			Dictionary<string, decimal> dicWeights = new Dictionary<string, decimal> { { "KillWeight", 0 }, { "BatchDetailsWeight", 0 }, { "DeliveryWeight", 0 } };
			using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
			{
				scCommand.Parameters.Add("@KillNumber", SqlDbType.BigInt).Value = lngKillNumber;
				using (SqlDataReader sdrReader = scCommand.ExecuteReader())
				{
					if (sdrReader.Read())
					{
						dicWeights["KillWeight"] = GetDecimal(sdrReader, 0);
						dicWeights["BatchDetailsWeight"] = GetDecimal(sdrReader, 1);
						dicWeights["DeliveryWeight"] = GetDecimal(sdrReader, 2);
					}
				}
			}
			return dicWeights;
		}

		#endregion Lookups
	}
}
