/*
 * Calls the database helpers the screens use directly against the PCS and SMS databases set up by
 * DataFixture, and checks the rows they leave behind. Each test opens its own connection and
 * inserts its own data, keyed by a code NewCode makes from the clock, so tests sharing the Data
 * collection do not see each other's rows. AddCarton writes a TRANSACTION row and returns its ID;
 * AddOrder and AddLine build SMS orders and their lines. The tests read results back through the
 * same helpers or through plain SQL.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Models;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The data members the screens call (DBSQLTransaction, DBSQLSMSOrder, DBSQLGeneral,
	/// DBSQLProductReturn), in direct mode against the SQL Server stand-in.
	/// </summary>
	[Collection("Data")]
	public class DataScreensTests
	{
		readonly DataFixture m_dfFixture;

		public DataScreensTests(DataFixture dfFixture)
		{
			m_dfFixture = dfFixture;
		}

		static SqlConnection Open(string strConnection)
		{
			SqlConnection scConnection = new SqlConnection(strConnection);
			scConnection.Open();
			return scConnection;
		}

		static string NewCode(string strPrefix) => strPrefix + DateTime.UtcNow.Ticks % 100000000;

		/// <summary>
		/// Returns the new transaction ID. No carton flag or customer is set, and the sold flag can
		/// be set for the lookup test.
		/// </summary>
		static long AddCarton(SqlConnection scConnection, string strCode, decimal decWeight, string strExternal, bool blnSold = false)
		{
			return Convert.ToInt64(DBSQLGeneral.Insert(scConnection, "TRANSACTION",
				new SqlParameter("@fldProductCode", strCode),
				new SqlParameter("@fldProductEAN", 9312345000017L),
				new SqlParameter("@fldTransactionNetWeight", decWeight),
				new SqlParameter("@fldTransactionDateTime", new DateTime(2026, 12, 1, 8, 0, 0)),
				new SqlParameter("@fldTransactionExpiryDate", new DateTime(2026, 12, 31)),
				new SqlParameter("@fldTransactionPieces", 1),
				new SqlParameter("@fldTransactionSold", blnSold),
				new SqlParameter("@fldExternalSerial", strExternal),
				new SqlParameter("@fldTrasnactionNote", "")));
		}

		/// <summary>
		/// Reads the weight through the lookup the screens use. This would throw for a deleted ID,
		/// because the lookup then returns null.
		/// </summary>
		static decimal Weight(SqlConnection scConnection, long lngID) => DBSQLTransaction.GetTransactionByID(scConnection, lngID).TransactionNetWeight;

		[Fact]
		public async Task SplitTransaction_MovesTheWeightToANewCarton_AndUnSplitPutsItBack()
		{
			string strCode = NewCode("SPL");
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				long lngDrum = AddCarton(scConnection, strCode, 2.5m, "DRUM" + strCode);

				// Asking for 3 kg from a 2.5 kg carton is refused with -1 and changes nothing, as
				// the later weights show.
				Assert.Equal(-1, await DBSQLTransaction.SplitTransactionAsync(scConnection, lngDrum, 3m, DateTime.Now));
				// Splitting off 1 kg leaves 2.5 - 1 = 1.5 kg on the original and returns the new
				// carton's ID.
				long lngSplit = await DBSQLTransaction.SplitTransactionAsync(scConnection, lngDrum, 1m, DateTime.Now);

				Assert.True(lngSplit > lngDrum);
				Assert.Equal(1.5m, Weight(scConnection, lngDrum));
				// The split carton is found by its own serial, not as the drum whose label it copied.
				Transaction tSplit = await DBSQLTransaction.GetTransactionByIDAsync(scConnection, new ProductBarcodeEntity { ProductCode = strCode, ProductSerialNo = lngSplit.ToString(), FullBarcode = lngSplit.ToString() });
				Assert.Equal(lngSplit, tSplit.TransactionID);
				// The split holds the 1 kg taken off.
				Assert.Equal(1m, tSplit.TransactionNetWeight);

				// Un-splitting the original carton, which came from no split, does nothing and
				// returns 0.
				Assert.Equal(0, await DBSQLTransaction.UnSplitTransactionAsync(scConnection, lngDrum));
				// Un-splitting the split returns 1, restores the original to 2.5 kg and deletes
				// the split row.
				Assert.Equal(1, await DBSQLTransaction.UnSplitTransactionAsync(scConnection, lngSplit));
				Assert.Equal(2.5m, Weight(scConnection, lngDrum));
				Assert.Null(DBSQLTransaction.GetTransactionByID(scConnection, lngSplit));
			}
		}

		[Fact]
		public void GetTransactionByID_FindsBySerialText_ProductAndExternalSerial()
		{
			string strCode = NewCode("GTI");
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				long lngPlain = AddCarton(scConnection, strCode, 1m, "");
				long lngExternal = AddCarton(scConnection, strCode, 2m, "EXT" + strCode);
				// A sold third carton whose external serial extends the second one's; the two list
				// calls below count one or two matches depending on their flag.
				AddCarton(scConnection, strCode, 3m, "EXT" + strCode + "B", true);

				// A serial given as text finds the plain carton by its ID.
				Assert.Equal(lngPlain, DBSQLTransaction.GetTransactionByID(scConnection, lngPlain.ToString()).TransactionID);
				// The external serial alone finds the second carton.
				Assert.Equal(lngExternal, DBSQLTransaction.GetTransactionByID(scConnection, "EXT" + strCode).TransactionID);
				Assert.Equal(lngExternal, DBSQLTransaction.GetTransactionByID(scConnection, strCode, "EXT" + strCode).TransactionID);
				// With a product code that does not match, the same external serial finds nothing.
				Assert.Null(DBSQLTransaction.GetTransactionByID(scConnection, "OTHER", "EXT" + strCode));

				Assert.Single(DBSQLTransaction.GetTransactionsByID(scConnection, "EXT" + strCode, false));
				Assert.Equal(2, DBSQLTransaction.GetTransactionsByID(scConnection, "EXT" + strCode, true).Count);
				// Only barcodes already present in TRANSACTION come back; the NEW one is unknown.
				Assert.Equal(new List<string> { "EXT" + strCode }, DBSQLTransaction.CheckTransactionBarcodes(scConnection, new List<string> { "EXT" + strCode, "NEW" + strCode }));
			}
		}

		/// <summary>
		/// CreditInvoiceNum is stored as DBNull unless the ID of an order to credit is given. Every
		/// order has 4 cartons and 1 pallet and shares one checkout time.
		/// </summary>
		static int AddOrder(SqlConnection scConnection, int intCompanyID, string strOrderNo, bool blnInactive, string strCreditFor = null)
		{
			return Convert.ToInt32(DBSQLGeneral.Insert(scConnection, "Orders",
				new SqlParameter("@CompanyID", intCompanyID),
				new SqlParameter("@OrderNo", strOrderNo),
				new SqlParameter("@OrderedDate", new DateTime(2026, 12, 10)),
				new SqlParameter("@OrderCheckoutDate", new DateTime(2026, 12, 12, 9, 30, 0)),
				new SqlParameter("@OrderInactive", blnInactive),
				new SqlParameter("@OrderCartonCount", 4),
				new SqlParameter("@OrderPalletCount", 1),
				new SqlParameter("@CreditInvoiceNum", (object)strCreditFor ?? DBNull.Value)));
		}

		/// <summary>
		/// Ordered and picked quantities vary by order; every line has carton count 3 and is not
		/// marked as picked.
		/// </summary>
		static void AddLine(SqlConnection scConnection, int intOrderID, int intProductID, decimal decOrdered, decimal decPicked)
		{
			DBSQLGeneral.Insert(scConnection, "OrdersDetails",
				new SqlParameter("@OrderID", intOrderID),
				new SqlParameter("@ProductID", intProductID),
				new SqlParameter("@ItemQuantity", decOrdered),
				new SqlParameter("@OrderItemQuantity", decPicked),
				new SqlParameter("@ProductPick", false),
				new SqlParameter("@OrdersDetailCartonCount", 3));
		}

		[Fact]
		public void GetPickOrder_ReadsTheOrderBack_AndThePickingFormsKeepOnlyOpenOrders()
		{
			string strCode = NewCode("PO");
			// DefaultSite is shared app state, so it is set to empty before the lookups instead of
			// keeping whatever an earlier test left.
			AppSettings.Instance.DefaultSite = "";
			using (SqlConnection scConnection = Open(m_dfFixture.SmsConnection))
			{
				int intCompanyID = Convert.ToInt32(DBSQLGeneral.Insert(scConnection, "Company", new SqlParameter("@CompanyName", "Cust " + strCode), new SqlParameter("@CompanyCode", strCode)));
				int intProductID = Convert.ToInt32(DBSQLGeneral.Insert(scConnection, "Product", new SqlParameter("@ProductPLUCode", strCode), new SqlParameter("@ProductDescription", "Prod " + strCode)));
				// There is a partly picked order (2 of 5), a fully picked order (5 of 5) and an
				// inactive order, and then a credit order whose CreditInvoiceNum holds the open
				// order's ID.
				int intOpen = AddOrder(scConnection, intCompanyID, "SO" + strCode, false);
				int intPicked = AddOrder(scConnection, intCompanyID, "SP" + strCode, false);
				int intInactive = AddOrder(scConnection, intCompanyID, "SI" + strCode, true);
				AddLine(scConnection, intOpen, intProductID, 5, 2);
				AddLine(scConnection, intPicked, intProductID, 5, 5);
				int intCredit = AddOrder(scConnection, intCompanyID, "CR" + strCode, false, intOpen.ToString());

				SMSOrder soOrder = DBSQLSMSOrder.GetPickOrder(scConnection, intOpen);
				Assert.Equal("SO" + strCode, soOrder.OrderNo);
				Assert.Equal("Cust " + strCode, soOrder.CompanyName);
				// The carton count is the order's own 4, not a line's 3.
				Assert.Equal(4, soOrder.OrderCartonCount);
				Assert.Equal(intOpen, DBSQLSMSOrder.GetPickOrder(intOpen, strCode).OrderID);
				// Inactive orders are not returned, whether looked up by ID or by order number.
				Assert.Null(DBSQLSMSOrder.GetPickOrder(intInactive, strCode));
				Assert.Null(DBSQLSMSOrder.GetPickOrder(scConnection, "SI" + strCode));
				// The credit order is found from the order it credits.
				Assert.Equal(intCredit, DBSQLSMSOrder.GetCreditOrder(intOpen).OrderID);

				// By this lookup, a partly picked order is still open and a fully picked one is
				// not.
				Assert.NotNull(DBSQLSMSOrder.GetPickOrderByOrderNo(m_dfFixture.SmsConnection, intOpen, null, null, 0, "", "", 0, false));
				Assert.Null(DBSQLSMSOrder.GetPickOrderByOrderNo(m_dfFixture.SmsConnection, intPicked, null, null, 0, "", "", 0, false));
				// By checkout date, all three active orders come back, picked and credit included,
				// in insertion order; the inactive one is left out.
				Assert.Equal(new[] { intOpen, intPicked, intCredit }, DBSQLSMSOrder.GetPickOrdersByCheckoutDate(scConnection, intCompanyID, new DateTime(2026, 12, 12)).Select(o => o.OrderID));
			}
		}

		[Fact]
		public void CartonCounts_AreReadAndTheLineCountsReset()
		{
			string strCode = NewCode("CC");
			using (SqlConnection scConnection = Open(m_dfFixture.SmsConnection))
			{
				int intOrderID = AddOrder(scConnection, 0, "CC" + strCode, false);
				// One line for product 0, with 1 ordered and none picked.
				AddLine(scConnection, intOrderID, 0, 1, 0);
				int intCartons = -1, intFresh = -1, intFrozen = -1, intPallets = -1;

				// Returns 1 and fills the four ref values from the order: 4 cartons, no fresh or
				// frozen, 1 pallet. Starting them at -1 shows that each one was written.
				Assert.Equal(1, DBSQLSMSOrder.GetCartonCounts(scConnection, intOrderID, ref intCartons, ref intFresh, ref intFrozen, ref intPallets));
				Assert.Equal((4, 0, 0, 1), (intCartons, intFresh, intFrozen, intPallets));
				// One row is changed, and the line's carton count of 3 drops to 0.
				Assert.Equal(1, DBSQLSMSOrder.ResetOrderDetailCounts(m_dfFixture.SmsConnection, intOrderID));
				Assert.Equal(0L, Convert.ToInt64(new SqlCommand("SELECT SUM(OrdersDetailCartonCount) FROM OrdersDetails WHERE OrderID = " + intOrderID, scConnection).ExecuteScalar()));
			}
		}

		[Fact]
		public async Task ProcessSerialNo_GivesABarcodeThatParsesBackToTheSerialOrPallet()
		{
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				long lngCarton = AddCarton(scConnection, NewCode("PSN"), 12.34m, "");
				long lngPallet = Convert.ToInt64(DBSQLGeneral.Insert(scConnection, "PALLET", new SqlParameter("@fldPalletNote", "test")));

				// The built barcode parses back to the same serial and carries the 12.34 kg as GS1
				// (3102) 001234, that is, two decimals in six digits.
				string strCarton = await DBSQLGeneral.ProcessSerialNo(lngCarton.ToString(), false);
				Assert.Equal(lngCarton.ToString(), BarcodeHelper.GetSerialNo(strCarton));
				Assert.Contains("3102001234", strCarton);
				// With true, a pallet barcode is built, and it parses back to the pallet number.
				Assert.Equal(lngPallet, BarcodeHelper.ParsePalletBarcode(await DBSQLGeneral.ProcessSerialNo(lngPallet.ToString(), true)).PalletNo);
				// A pallet number with no row gives an empty string.
				Assert.Equal("", await DBSQLGeneral.ProcessSerialNo((lngPallet + 1000).ToString(), true));
			}
		}

		[Fact]
		public void KillDeliveryBatchWeight_SumsWhatWasTakenFromTheKill()
		{
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				long lngKill = Convert.ToInt64(DBSQLGeneral.Insert(scConnection, "Kill", new SqlParameter("@fldKillWeight", 300m)));
				// Two batch rows of 40 and 60 kg and one delivery row of 150 kg hang off the kill;
				// the helper returns the kill weight and each sum under fixed keys.
				DBSQLGeneral.Insert(scConnection, "BatchDetails", new SqlParameter("@fldKillNumber", lngKill), new SqlParameter("@fldBatchDetailsWeight", 40m));
				DBSQLGeneral.Insert(scConnection, "BatchDetails", new SqlParameter("@fldKillNumber", lngKill), new SqlParameter("@fldBatchDetailsWeight", 60m));
				new SqlCommand("INSERT INTO DELIVERYITEMS (fldKillNumber, fldDeliveryWeight) VALUES (" + lngKill + ", 150)", scConnection).ExecuteNonQuery();

				Dictionary<string, decimal> dicWeights = DBSQLGeneral.GetKillDeliveryBatchWeight(scConnection, lngKill);

				Assert.Equal(300m, dicWeights["KillWeight"]);
				// 40 + 60 = 100.
				Assert.Equal(100m, dicWeights["BatchDetailsWeight"]);
				Assert.Equal(150m, dicWeights["DeliveryWeight"]);
			}
		}

		[Fact]
		public async Task AddNonExistingColumn_AddsAMissingColumnOnce()
		{
			string strColumn = NewCode("Col");
			// True when the column was added; the second call gives false because the column
			// already exists.
			Assert.True(await DBSQLGeneral.AddNonExistingColumn(m_dfFixture.SmsConnection, "Orders", strColumn, "VARCHAR(50)", "NULL"));
			Assert.False(await DBSQLGeneral.AddNonExistingColumn(m_dfFixture.SmsConnection, "Orders", strColumn, "VARCHAR(50)", "NULL"));
			using (SqlConnection scConnection = Open(m_dfFixture.SmsConnection))
				Assert.True(await DBSQLGeneral.CheckColumnExistsAsync(scConnection, "Orders", strColumn));
		}

		[Fact]
		public void ProductReturn_IsLogged()
		{
			using (SqlConnection scConnection = Open(m_dfFixture.PcsConnection))
			{
				long lngCarton = AddCarton(scConnection, NewCode("RET"), 1m, "");
				// One row is inserted, and its note is then read back from the row matching the
				// product code and transaction ID.
				Assert.Equal(1, DBSQLProductReturn.Insert(scConnection, 7, "RET", lngCarton, "Pallet ID: (3)"));
				Assert.Equal("Pallet ID: (3)", new SqlCommand("SELECT ProductReturnNote FROM ProductReturn WHERE fldProductCode = 'RET' AND fldTransactionID = " + lngCarton, scConnection).ExecuteScalar());
			}
		}
	}
}
