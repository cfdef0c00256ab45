/*
 * Checks the carton (TRANSACTION) queries and the shared table helpers against the database whose
 * connection string the "Data" collection's fixture supplies. The database tests each open their
 * own connection, write the rows they need through DBSQLGeneral.Insert or the class under test,
 * and read them back through the helper being checked. ProcessBarcode is instead run on a
 * DataTable built in memory, so it needs no database. Product codes are built from the clock, so a
 * rerun against the same database adds fresh rows instead of meeting earlier ones.
 */
using System;
using System.Data;
using System.Linq;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Models;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// Carton (TRANSACTION) lookups and the table helpers the data classes share, in direct mode.
	/// </summary>
	[Collection("Data")]
	public class TransactionTests
	{
		readonly DataFixture m_dfFixture;

		public TransactionTests(DataFixture dfFixture)
		{
			m_dfFixture = dfFixture;
		}

		/// <summary>
		/// Returns an already opened connection; each caller disposes it through its own using
		/// block.
		/// </summary>
		SqlConnection Open()
		{
			SqlConnection scConnection = new SqlConnection(m_dfFixture.PcsConnection);
			scConnection.Open();
			return scConnection;
		}

		/// <summary>
		/// Inserts a PRODUCT row in which only the code and EAN vary. Every other column gets a
		/// fixed value, so the carton created from it has a known product to refer to.
		/// </summary>
		static void AddProduct(SqlConnection scConnection, string strCode, string strEAN)
		{
			DBSQLGeneral.Insert(scConnection, "PRODUCT",
				new SqlParameter("@fldProductCode", strCode),
				new SqlParameter("@fldProductEANBarcode", strEAN),
				new SqlParameter("@fldProductDescription", "Test " + strCode),
				new SqlParameter("@fldProductGrade", "A"),
				new SqlParameter("@fldProductPackage", "CTN"),
				new SqlParameter("@fldProductFrozen", false),
				new SqlParameter("@fldProductPieces", 1),
				new SqlParameter("@fldProductExport", false),
				new SqlParameter("@fldProductPiecesDependent", false),
				new SqlParameter("@fldProductPrice", 10m));
		}

		[Fact]
		public void FindOrCreateTransaction_CreatesTheCartonOnce_ThenFindsIt()
		{
			// The tick remainder has at most eight digits, so the code is "FOC" plus up to eight
			// digits; for example ticks ending in 12345678 give "FOC12345678". Substring(3) then
			// yields "12345678", which the barcode below uses as its serial part.
			string strCode = "FOC" + DateTime.UtcNow.Ticks % 100000000;
			using (SqlConnection scConnection = Open())
			{
				// This EAN is the same one the barcode entity carries in ProductEANBarcode.
				AddProduct(scConnection, strCode, "9312345000017");
				ProductBarcodeEntity pbeBarcode = new ProductBarcodeEntity
				{
					FullBarcode = "0109312345000017310300250021" + strCode.Substring(3),
					ProductCode = strCode,
					ProductEANBarcode = "9312345000017",
					ProductSerialNo = strCode.Substring(3),
					ProductExternalSerialNo = strCode.Substring(3),
					ProductWeight = 2.5m,
					PackedDate = new DateTime(2026, 12, 1)
				};

				// The second call is made with the same barcode entity. It must return the carton
				// that the first call wrote instead of inserting another one, which the last
				// assertion checks by comparing TransactionIDs.
				Transaction tCreated = DBSQLTransaction.FindOrCreateTransaction(scConnection, pbeBarcode, 0, "TEST");
				Transaction tFound = DBSQLTransaction.FindOrCreateTransaction(scConnection, pbeBarcode, 0, "TEST");

				Assert.True(tCreated.TransactionID > 0);
				Assert.Equal(strCode, tCreated.ProductCode);
				Assert.Equal(2.5m, tCreated.TransactionNetWeight);
				Assert.Equal(pbeBarcode.FullBarcode, tCreated.ExternalSerial);
				Assert.Equal(tCreated.TransactionID, tFound.TransactionID);
			}
		}

		/// <summary>
		/// Three candidate rows with chosen values. Rows 101 and 102 have external serials that
		/// differ only in their final character and use-by days ten days apart. Row 555 has the
		/// short external serial "555" and shares 102's dates.
		/// </summary>
		static DataTable Candidates()
		{
			DataTable dtTable = new DataTable();
			dtTable.Columns.Add("fldTransactionID", typeof(long));
			dtTable.Columns.Add("fldExternalSerial", typeof(string));
			dtTable.Columns.Add("fldTransactionExpiryDate", typeof(DateTime));
			dtTable.Columns.Add("fldTransactionDateTime", typeof(DateTime));
			dtTable.Columns.Add("fldTransactionNetWeight", typeof(decimal));
			dtTable.Rows.Add(101L, "01093123450000171000LOT1", new DateTime(2027, 1, 10), new DateTime(2026, 12, 1), 5m);
			dtTable.Rows.Add(102L, "01093123450000171000LOT2", new DateTime(2027, 1, 20), new DateTime(2026, 12, 2), 6m);
			dtTable.Rows.Add(555L, "555", new DateTime(2027, 1, 20), new DateTime(2026, 12, 2), 7m);
			return dtTable;
		}

		[Fact]
		public void ProcessBarcode_PicksTheRowThatFitsTheBarcode()
		{
			// All four calls read the same three rows. Each one asserts on the fldTransactionID of
			// the DataRow returned, or on null when no row fits.
			DataTable dtTable = Candidates();

			// The full barcode itself.
			Assert.Equal(102L, DBSQLTransaction.ProcessBarcode(dtTable, "01093123450000171000LOT2", "LOT2", -1, null, null, 0m)["fldTransactionID"]);
			// Serial part plus the use-by day, whatever the time of day.
			Assert.Equal(101L, DBSQLTransaction.ProcessBarcode(dtTable, "other", "1000LOT", -1, null, new DateTime(2027, 1, 10, 15, 0, 0), 0m)["fldTransactionID"]);
			// A short serial is the carton's own serial number.
			Assert.Equal(555L, DBSQLTransaction.ProcessBarcode(dtTable, "other", "X", 555, null, null, 0m)["fldTransactionID"]);
			// Nothing fits.
			Assert.Null(DBSQLTransaction.ProcessBarcode(dtTable, "other", "X", 1, null, null, 0m));
		}

		[Fact]
		public void AppendTransactionNote_AddsAfterTheExistingNote()
		{
			using (SqlConnection scConnection = Open())
			{
				// DBSQLGeneral.Insert returns the new row's key, which is converted to long here
				// and used as the carton ID for both the append and the read-back.
				long lngID = Convert.ToInt64(DBSQLGeneral.Insert(scConnection, "TRANSACTION",
					new SqlParameter("@fldProductCode", "NOTE"),
					new SqlParameter("@fldTrasnactionNote", "FIRST")));

				// AppendTransactionNote is given the connection string, not the open connection,
				// so it works through a connection of its own; the read below goes through the
				// test's connection.
				DBSQLTransaction.AppendTransactionNote(m_dfFixture.PcsConnection, lngID, "R 12 2026-12-14");

				// The expected value is the old note, a single space, then the appended text.
				// .Result blocks until the async read finishes.
				Assert.Equal("FIRST R 12 2026-12-14", DBSQLTransaction.GetTransactionBySerialAsync(scConnection, lngID).Result.TransactionNote);
			}
		}

		[Fact]
		public void TransactionAdditional_Insert_WritesItsColumns()
		{
			using (SqlConnection scConnection = Open())
			{
				// The arguments are the transaction ID 42 and the value 3, which the query below
				// reads back from fldPalletLocationID. The two dates come from the clock and are
				// not checked.
				DBSQLTransactionAdditional.Insert(m_dfFixture.PcsConnection, 42, 3, DateTime.Now, DateTime.Now);

				// After the insert, the table must have all four columns. The column name is
				// passed as the assertion message, so a failure names the missing one.
				foreach (string strColumn in new[] { "fldPreviousLocationID", "fldOperatorCode", "TransactionAdditionalGroup", "TransactionAdditionalStatus" })
					Assert.True(DBSQLGeneral.CheckColumnExists(scConnection, "TransactionAdditional", strColumn), strColumn);
				// GetTableSchema is expected to return the table's columns with no data rows,
				// which the next two assertions check.
				DataTable dtSchema = DBSQLGeneral.GetTableSchema(scConnection, "TransactionAdditional");
				Assert.Contains("TransactionAdditionalStatus", dtSchema.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
				Assert.Equal(0, dtSchema.Rows.Count);
				using (SqlCommand scSelect = new SqlCommand("SELECT [fldPalletLocationID], [fldPreviousLocationID], [TransactionAdditionalStatus] FROM [TransactionAdditional] WHERE [fldTransactionID] = 42;", scConnection))
				{
					DataRow drRow = scSelect.ExecuteDataTable().Rows[0];
					Assert.Equal(3L, DBSQLGeneral.GetLong(drRow, "fldPalletLocationID"));
					// The status column is not passed to Insert, yet it must read "Created"
					// afterwards.
					Assert.Equal("Created", DBSQLGeneral.GetString(drRow, "TransactionAdditionalStatus"));
				}
			}
		}

		[Fact]
		public void TransactionLnk_SaveGetsANewKey_LoadReadsItBack_DeleteRemovesIt()
		{
			using (SqlConnection scConnection = Open())
			{
				TransactionLnk tlLink = new TransactionLnk { TransactionLnkFrom = 11, TransactionLnkTo = 12, TransactionLnkCreated = DateTime.Now, TransactionLnkMachine = "HH-1" };

				// Save must give the link a new non-empty Guid key, which the assertion on
				// TransactionLnkID checks. Load then reads the row back by that key.
				tlLink.Save(scConnection);
				TransactionLnk tlLoaded = tlLink.Load(scConnection);

				Assert.NotEqual(Guid.Empty, tlLink.TransactionLnkID);
				// TransactionLnkTo is compared as a decimal, 12m.
				Assert.Equal(12m, tlLoaded.TransactionLnkTo);
				Assert.Equal("HH-1", tlLoaded.TransactionLnkMachine);
				// Delete returns the number of rows it removed, which is exactly one here. After
				// that, Load finds nothing and returns null.
				Assert.Equal(1, TransactionLnk.Delete(scConnection, tlLink.TransactionLnkID));
				Assert.Null(tlLink.Load(scConnection));
			}
		}
	}
}
