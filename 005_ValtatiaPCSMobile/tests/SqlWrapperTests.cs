/*
 * Runs the SQL wrapper types against the PCS database from the shared DataFixture. Each test opens
 * its own connection, writes rows, and reads them back through the reader, scalar and DataTable
 * paths and the DBSQLGeneral getters. Because all tests share one database, most of them key their
 * rows on a fresh number from NewBatchNo rather than a fixed value. The log test clears the local
 * SQL log first. Bulk insert and update, the batch lookups and transaction rollback are checked
 * the same way: the test queries the rows afterwards.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The SQL wrapper classes in direct mode (the default DatabaseConnectionMethod) against the PCS
	/// schema in the SQL Server stand-in.
	/// </summary>
	[Collection("Data")]
	public class SqlWrapperTests
	{
		readonly DataFixture m_dfFixture;

		/// <summary>
		/// xUnit gives each new instance of this class the single DataFixture of the "Data"
		/// collection, so rows written by one test stay in the database for the next.
		/// </summary>
		public SqlWrapperTests(DataFixture dfFixture)
		{
			m_dfFixture = dfFixture;
		}

		/// <summary>
		/// Opens a new wrapper connection on the fixture's PCS connection string. The caller owns
		/// it and disposes it with a using block.
		/// </summary>
		SqlConnection Open()
		{
			SqlConnection scConnection = new SqlConnection(m_dfFixture.PcsConnection);
			scConnection.Open();
			return scConnection;
		}

		/// <summary>
		/// Combines the clock with a random offset of 0 to 999, so results lie between 0 and
		/// 1,000,000,998. For example, ticks ending in 000000500 plus an offset of 42 give 542.
		/// </summary>
		static long NewBatchNo() => DateTime.UtcNow.Ticks % 1000000000L + new Random().Next(1000);

		[Fact]
		public async Task ExecuteCalls_WriteAndReadTheDatabase()
		{
			long lngBatchNo = NewBatchNo();
			using (SqlConnection scConnection = Open())
			{
				using (SqlCommand scInsert = new SqlCommand("INSERT INTO [Batch] ([fldBatchNo], [fldBatchDescription], [fldBatchWeight]) VALUES (@No, @Desc, @Wgt);", scConnection))
				{
					scInsert.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					scInsert.Parameters.AddWithValue("@Desc", "WRAPPER");
					// The Money parameter holding 12.5 has to come back through GetDecimal as
					// exactly 12.5m for the assertion below to hold.
					scInsert.Parameters.Add("@Wgt", SqlDbType.Money).Value = 12.5m;
					// ExecuteNonQueryAsync returns the affected row count, which is one for a
					// single-row insert.
					Assert.Equal(1, await scInsert.ExecuteNonQueryAsync());
				}

				using (SqlCommand scCount = new SqlCommand("SELECT COUNT(*) FROM [Batch] WHERE [fldBatchNo] = @No;", scConnection))
				{
					scCount.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					// COUNT(*) arrives boxed as an object; Convert.ToInt32 lets the comparison
					// with 1 ignore which integer type the value arrived as.
					Assert.Equal(1, Convert.ToInt32(scCount.ExecuteScalar()));
				}

				using (SqlCommand scSelect = new SqlCommand("SELECT [fldBatchID], [fldBatchDescription], [fldBatchWeight] FROM [Batch] WHERE [fldBatchNo] = @No;", scConnection))
				{
					scSelect.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					using (SqlDataReader sdrReader = scSelect.ExecuteReader())
					{
						Assert.True(sdrReader.Read());
						Assert.Equal("WRAPPER", DBSQLGeneral.GetString(sdrReader, "fldBatchDescription"));
						Assert.Equal(12.5m, DBSQLGeneral.GetDecimal(sdrReader, "fldBatchWeight"));
						// A second Read returning false shows the batch number matched exactly one
						// row.
						Assert.False(sdrReader.Read());
					}

					// The same command runs again as a DataTable, which checks that it can execute
					// a second time with its parameter intact and that the text column maps to
					// string.
					DataTable dtTable = await scSelect.ExecuteDataTableAsync("Batch");
					Assert.Single(dtTable.Rows);
					Assert.Equal(typeof(string), dtTable.Columns["fldBatchDescription"].DataType);
					Assert.True(DBSQLGeneral.GetLong(dtTable.Rows[0], "fldBatchID") > 0);
				}
			}
		}

		[Fact]
		public async Task LogSqlQueries_KeepsEachStatementInTheLocalSqlLog()
		{
			// Emptying the local log first lets Assert.Single below see only this test's
			// statement.
			await App.Database.DeleteAllSqlLogs();
			// The logging flag lives on the shared settings singleton. It is cleared in the
			// finally block so later tests stop logging even if the query throws.
			AppSettings.Instance.LogSqlQueries = true;
			try
			{
				using (SqlConnection scConnection = Open())
				using (SqlCommand scCommand = new SqlCommand("SELECT COUNT(*) FROM [Batch] WHERE [fldBatchNo] = @No;", scConnection))
				{
					scCommand.Parameters.Add("@No", SqlDbType.BigInt).Value = 4711L;
					await scCommand.ExecuteScalarAsync();
				}
			}
			finally
			{
				AppSettings.Instance.LogSqlQueries = false;
			}

			SqlLog slLog = Assert.Single(await App.Database.GetSqlLogs());
			// The logged message holds the statement text and, on the next check, each parameter
			// rendered as name = value.
			Assert.Contains("SELECT COUNT(*) FROM [Batch]", slLog.Message());
			Assert.Contains("@No = 4711", slLog.Message());
			// The log records the calling method as Class.Method, so this check depends on the
			// test's own class and method names.
			Assert.Equal(nameof(SqlWrapperTests) + "." + nameof(LogSqlQueries_KeepsEachStatementInTheLocalSqlLog), slLog.Method);
		}

		[Fact]
		public void NullParameter_IsStoredAsNull()
		{
			long lngBatchNo = NewBatchNo();
			using (SqlConnection scConnection = Open())
			{
				using (SqlCommand scInsert = new SqlCommand("INSERT INTO [Batch] ([fldBatchNo], [fldBatchComment]) VALUES (@No, @Comment);", scConnection))
				{
					scInsert.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					// A null Value on a typed NVarChar parameter must reach the column as SQL
					// NULL, which the IS NULL count below confirms.
					scInsert.Parameters.Add("@Comment", SqlDbType.NVarChar).Value = null;
					scInsert.ExecuteNonQuery();
				}

				using (SqlCommand scCount = new SqlCommand("SELECT COUNT(*) FROM [Batch] WHERE [fldBatchNo] = @No AND [fldBatchComment] IS NULL;", scConnection))
				{
					scCount.Parameters.Add("@No", SqlDbType.BigInt).Value = lngBatchNo;
					Assert.Equal(1, Convert.ToInt32(scCount.ExecuteScalar()));
				}
			}
		}

		[Fact]
		public void Transaction_RolledBackWorkIsGone_CommittedWorkStays()
		{
			long lngRolledBack = NewBatchNo();
			// Two adjacent numbers are used. The first is inserted and rolled back, the second
			// inserted and committed, each in its own transaction on the same connection.
			long lngCommitted = lngRolledBack + 1;
			using (SqlConnection scConnection = Open())
			{
				foreach (long lngNo in new[] { lngRolledBack, lngCommitted })
				{
					using (SqlTransaction stTransaction = scConnection.BeginTransaction())
					{
						using (SqlCommand scInsert = new SqlCommand("INSERT INTO [Batch] ([fldBatchNo]) VALUES (@No);", scConnection, stTransaction))
						{
							scInsert.Parameters.Add("@No", SqlDbType.BigInt).Value = lngNo;
							scInsert.ExecuteNonQuery();
						}
						if (lngNo == lngRolledBack)
							stTransaction.Rollback();
						else
							stTransaction.Commit();
					}
				}

				using (SqlCommand scCount = new SqlCommand("SELECT [fldBatchNo] FROM [Batch] WHERE [fldBatchNo] IN (@A, @B);", scConnection))
				{
					scCount.Parameters.Add("@A", SqlDbType.BigInt).Value = lngRolledBack;
					scCount.Parameters.Add("@B", SqlDbType.BigInt).Value = lngCommitted;
					DataTable dtTable = scCount.ExecuteDataTable();
					// Only the committed insert survives, so the query for both numbers returns
					// one row whose number is lngCommitted.
					Assert.Single(dtTable.Rows);
					Assert.Equal(lngCommitted, DBSQLGeneral.GetLong(dtTable.Rows[0], "fldBatchNo"));
				}
			}
		}

		[Fact]
		public void CheckForBatchNo_CreatesTheBatchOnceThenFindsIt()
		{
			long lngBatchNo = NewBatchNo();
			using (SqlConnection scConnection = Open())
			{
				long lngCreated = DBSQLBatch.CheckForBatchNo(scConnection, lngBatchNo, "ORDER 1");
				// The second call passes the same number with a different description. Getting the
				// same key back shows the batch is found by number and no second batch is created.
				long lngFound = DBSQLBatch.CheckForBatchNo(scConnection, lngBatchNo, "ORDER 2");

				Assert.True(lngCreated > 0);
				Assert.Equal(lngCreated, lngFound);
			}
		}

		[Fact]
		public void CheckForDefaultBatch_CreatesTheDefaultOnceThenFindsIt()
		{
			using (SqlConnection scConnection = Open())
			{
				long lngFirst = DBSQLBatch.CheckForDefaultBatch(scConnection);
				// The first call may create the default batch or find an earlier one; either way
				// the second call must return the same key.
				long lngSecond = DBSQLBatch.CheckForDefaultBatch(scConnection);

				Assert.Equal(lngFirst, lngSecond);
			}
		}

		[Fact]
		public void BulkInsert_ReturnsNewKeys_BulkUpdate_ChangesThoseRows()
		{
			// The product code carries a fresh number, so the final select by code sees only the
			// three rows inserted here.
			string strProduct = "BULK" + NewBatchNo();
			DataTable dtSource = new DataTable("TRANSACTION");
			dtSource.Columns.Add("fldTransactionID", typeof(long));
			dtSource.Columns.Add("fldProductCode", typeof(string));
			dtSource.Columns.Add("fldTransactionNetWeight", typeof(decimal));
			for (int intIndex = 0; intIndex < 3; intIndex++)
				dtSource.Rows.Add(0L, strProduct, 1m + intIndex);

			using (SqlConnection scConnection = Open())
			{
				// The returned table has one row per inserted row, holding its new
				// fldTransactionID. Those keys then drive the update table.
				DataTable dtKeys = SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION", new[] { "fldTransactionID" }, new[] { "fldTransactionID" }, dtSource, false);

				Assert.Equal(3, dtKeys.Rows.Count);
				DataTable dtUpdate = new DataTable("TRANSACTION");
				dtUpdate.Columns.Add("fldTransactionID", typeof(long));
				dtUpdate.Columns.Add("fldTransactionNetWeight", typeof(decimal));
				foreach (DataRow drKey in dtKeys.Rows)
				{
					long lngID = DBSQLGeneral.GetLong(drKey, "fldTransactionID");
					Assert.True(lngID > 0);
					dtUpdate.Rows.Add(lngID, 9.25m);
				}

				// BulkUpdate matches rows on fldTransactionID and returns how many it changed:
				// three here, all set to 9.25.
				Assert.Equal(3, SqlBulkOperations.BulkUpdate(scConnection, "TRANSACTION", new[] { "fldTransactionID" }, dtUpdate));

				using (SqlCommand scSelect = new SqlCommand("SELECT [fldTransactionNetWeight] FROM [TRANSACTION] WHERE [fldProductCode] = @Code;", scConnection))
				{
					scSelect.Parameters.Add("@Code", SqlDbType.NVarChar).Value = strProduct;
					DataTable dtRows = scSelect.ExecuteDataTable();
					Assert.Equal(3, dtRows.Rows.Count);
					foreach (DataRow drRow in dtRows.Rows)
						Assert.Equal(9.25m, DBSQLGeneral.GetDecimal(drRow, "fldTransactionNetWeight"));
				}
			}
		}
	}
}
