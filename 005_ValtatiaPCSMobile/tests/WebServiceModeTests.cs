/*
 * Runs the SQL wrapper classes with the shared AppSettings switched to web-service mode, against
 * the host that WebServiceFixture starts for the "WebService" collection. xUnit builds a new
 * instance for every test, so the constructor sets the mode before each test and Dispose sets it
 * back to direct mode afterwards. Because the settings are a single process-wide instance and the
 * tests run one at a time, the other collections then see direct mode again. Rows are keyed by
 * NewBatchNo values, so each run reads back only the rows it wrote.
 */
using System;
using System.Data;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Helpers;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The SQL wrapper classes in web-service mode: every call goes to 006's SQL pass-through, which
	/// runs it on the SQL Server stand-in.
	/// </summary>
	[Collection("WebService")]
	public class WebServiceModeTests : IDisposable
	{
		readonly WebServiceFixture m_wsfFixture;

		public WebServiceModeTests(WebServiceFixture wsfFixture)
		{
			m_wsfFixture = wsfFixture;
			AppSettings.Instance.DatabaseConnectionMethod = DataConnectionMethod.WebService;
		}

		public void Dispose()
		{
			AppSettings.Instance.DatabaseConnectionMethod = DataConnectionMethod.SQLDirect;
		}

		SqlConnection Open()
		{
			SqlConnection scConnection = new SqlConnection(m_wsfFixture.PcsConnection);
			scConnection.Open();
			return scConnection;
		}

		/// <summary>
		/// A tick remainder below one billion plus a random 0–999. For example, ticks ending in
		/// 123456789 with a random value of 42 give 123456831. Adding the random part keeps two
		/// calls within the same tick apart.
		/// </summary>
		static long NewBatchNo() => DateTime.UtcNow.Ticks % 1000000000L + new Random().Next(1000);

		[Fact]
		public void ExecuteCalls_GoThroughTheWebService()
		{
			long lngBatchNo = NewBatchNo();
			using (SqlConnection scConnection = Open())
			{
				using (SqlCommand scInsert = new SqlCommand("INSERT INTO [Batch] ([fldBatchNo], [fldBatchDescription], [fldBatchDate]) VALUES (@No, @Desc, @Date);", scConnection))
				{
					scInsert.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					scInsert.Parameters.AddWithValue("@Desc", "VIA SERVICE");
					scInsert.Parameters.Add("@Date", SqlDbType.DateTime).Value = new DateTime(2026, 12, 14, 8, 30, 0);
					// The INSERT travels through the service, and ExecuteNonQuery must still
					// return the affected-row count, which is 1.
					Assert.Equal(1, scInsert.ExecuteNonQuery());
				}

				using (SqlCommand scSelect = new SqlCommand("SELECT [fldBatchID], [fldBatchDescription], [fldBatchDate] FROM [Batch] WHERE [fldBatchNo] = @No;", scConnection))
				{
					scSelect.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					// ExecuteScalar returns the first column of the first row, here fldBatchID.
					// The same command object is then reused for a reader and for an adapter.
					long lngID = Convert.ToInt64(scSelect.ExecuteScalar());
					Assert.True(lngID > 0);

					using (SqlDataReader sdrReader = scSelect.ExecuteReader())
					{
						Assert.True(sdrReader.Read());
						Assert.Equal("VIA SERVICE", DBSQLGeneral.GetString(sdrReader, "fldBatchDescription"));
						// The value read back must be exactly the 08:30:00 that was written.
						Assert.Equal(new DateTime(2026, 12, 14, 8, 30, 0), DBSQLGeneral.GetDateTime(sdrReader, "fldBatchDate"));
					}

					DataTable dtTable = new DataTable("Batch");
					using (SqlDataAdapter sdaAdapter = new SqlDataAdapter(scSelect))
						Assert.Equal(1, sdaAdapter.Fill(dtTable));
					Assert.Equal(lngID, DBSQLGeneral.GetLong(dtTable.Rows[0], "fldBatchID"));
				}
			}
		}

		[Fact]
		public void BulkInsert_ReturnsNewKeys_BulkUpdate_ChangesThoseRows()
		{
			string strProduct = "WSB" + NewBatchNo();
			DataTable dtSource = new DataTable("TRANSACTION");
			dtSource.Columns.Add("fldTransactionID", typeof(long));
			dtSource.Columns.Add("fldProductCode", typeof(string));
			dtSource.Columns.Add("fldTransactionNetWeight", typeof(decimal));
			// Both rows carry 0 in the key column. The per-run product code is what lets the final
			// COUNT see only these two rows.
			dtSource.Rows.Add(0L, strProduct, 1.5m);
			dtSource.Rows.Add(0L, strProduct, 2.5m);

			using (SqlConnection scConnection = Open())
			{
				DataTable dtKeys = SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION", new[] { "fldTransactionID" }, new[] { "fldTransactionID" }, dtSource, false);
				// BulkInsert returns a table with one row for each inserted source row, which
				// carries the new fldTransactionID values.
				Assert.Equal(2, dtKeys.Rows.Count);

				DataTable dtUpdate = new DataTable("TRANSACTION");
				dtUpdate.Columns.Add("fldTransactionID", typeof(long));
				dtUpdate.Columns.Add("fldTransactionSold", typeof(bool));
				foreach (DataRow drKey in dtKeys.Rows)
					dtUpdate.Rows.Add(DBSQLGeneral.GetLong(drKey, "fldTransactionID"), true);
				// The update is keyed on fldTransactionID. BulkUpdate returns the number of rows
				// it changed, which must be both rows.
				Assert.Equal(2, SqlBulkOperations.BulkUpdate(scConnection, "TRANSACTION", new[] { "fldTransactionID" }, dtUpdate));

				using (SqlCommand scCount = new SqlCommand("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldProductCode] = @Code AND [fldTransactionSold] = 1;", scConnection))
				{
					scCount.Parameters.Add("@Code", SqlDbType.NVarChar).Value = strProduct;
					Assert.Equal(2, Convert.ToInt32(scCount.ExecuteScalar()));
				}
			}
		}

		[Fact]
		public void ServerError_IsRaisedAsSqlException_WithTheServersMessage()
		{
			using (SqlConnection scConnection = Open())
			{
				using (SqlCommand scCommand = new SqlCommand("SELECT * FROM [NoSuchTable];", scConnection))
				{
					// A server-side error for the missing table must come back as a SqlException
					// whose message still names the table.
					SqlException seError = Assert.Throws<SqlException>(() => scCommand.ExecuteNonQuery());
					Assert.Contains("NoSuchTable", seError.Message, StringComparison.OrdinalIgnoreCase);
				}
			}
		}
	}
}
