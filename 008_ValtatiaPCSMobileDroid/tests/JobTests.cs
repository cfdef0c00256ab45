/*
 * Runs whole jobs against the app LaunchTests started, typing DroidHost commands or calling page
 * models on the device's main thread, then checking the outcome with SQL. xUnit builds one
 * instance per fact, so each fact logs in through the constructor and logs out in Dispose,
 * starting on the main page and ending on the logon page. Helpers seed cartons in stock, push a
 * screen as the menu does, look up a field's number in the page listing, and poll until a
 * condition holds.
 */
using System;
using System.Text.RegularExpressions;
using System.Threading;
using Android.StandIn;
using FreshMvvm;
using Valtatia.PCS.Mobile.Droid.Host;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.System;
using Xunit;

namespace Valtatia.PCS.Mobile.Droid.Tests
{
	/// <summary>
	/// Jobs done through the host as a user types them, on the app LaunchTests started: login through the
	/// login command (the licence stand-in keeps the page disabled), the screen pushed as the menu pushes
	/// it, then scans, typing and taps; Log Out at the end brings the logon page back.
	/// </summary>
	public class JobTests : IDisposable
	{
		/// <summary>
		/// Shared with LaunchTests, so every fact drives the same running app.
		/// </summary>
		private static DroidHost Host => LaunchTests.Host;

		public JobTests()
		{
			LaunchTests.WaitForLogon();
			var lpmLogon = (LogonPageModel)LaunchTests.CurrentPage().BindingContext;
			lpmLogon.OperatorCode = "12";
			lpmLogon.OperatorPassword = "pw12";
			// Page-model commands touch the UI, so they run through the device's main thread
			// rather than the test thread.
			AndroidDevice.InvokeOnMainThread(() => lpmLogon.LoginCommand.Execute(null));
			// Waits for both the main page and an open reader; WaitFor gives up quietly, so a
			// failed login surfaces only as a later failure.
			WaitFor(() => LaunchTests.CurrentPage().BindingContext is MainPageModel && ScannerHardware.OpenReaders > 0);
		}

		public void Dispose()
		{
			// The answer is given before the tap. Unlike Do, these outputs are not checked for
			// errors.
			Host.Execute("answer yes");
			Host.Execute("tap Log Out");
			LaunchTests.WaitForLogon();
		}

		private static void WaitFor(Func<bool> fnCondition, int intSeconds = 20)
		{
			// Polls every 100 ms until the condition holds or the deadline passes, so the default
			// of 20 seconds allows about 200 checks. It never fails on timeout; callers rely on
			// later asserts.
			for (DateTime dtEnd = DateTime.UtcNow.AddSeconds(intSeconds); !fnCondition() && DateTime.UtcNow < dtEnd;)
				Thread.Sleep(100);
		}

		/// <summary>Opens the screen as the main menu pushes it and waits until it has loaded.</summary>
		private static void Open<TPageModel>() where TPageModel : FreshBasePageModel
		{
			var fbpMenu = (FreshBasePageModel)LaunchTests.CurrentPage().BindingContext;
			AndroidDevice.InvokeOnMainThread(() => _ = fbpMenu.CoreMethods.PushPageModel<TPageModel>(null, false, true));
			// A page model that is a BasePageModel must also stop being busy, so the screen has
			// finished loading.
			WaitFor(() => LaunchTests.CurrentPage().BindingContext is TPageModel tpmOpen && !(tpmOpen is BasePageModel bpmLoading && bpmLoading.IsBusy));
		}

		/// <summary>The number the page listing gives the field that shows the text or holds it (a row's labels).</summary>
		private static string Field(string strText)
		{
			string strPage = Host.DescribePage();
			// Takes the nearest bracketed number before the text with no other '[' in between. For
			// "[3] SearchBar", "3" is returned. The text is escaped, so its characters match
			// literally.
			Match mField = Regex.Match(strPage, @"\[(\d+)\][^\[]*?" + Regex.Escape(strText));
			Assert.True(mField.Success, strText + " not listed:\n" + strPage);
			return mField.Groups[1].Value;
		}

		/// <summary>Runs the commands; returns the page listing after them.</summary>
		private static string Do(params string[] astrCommands)
		{
			foreach (string strCommand in astrCommands)
				Assert.DoesNotContain("error:", Host.Execute(strCommand));
			return Host.DescribePage();
		}

		/// <summary>A carton of LAMB1 in stock at the location; returns its ID.</summary>
		private static long Carton(int intSerial, int intLocation)
		{
			// SCOPE_IDENTITY in the same batch returns the new row's ID. The second insert then
			// places the carton at the location.
			long lngID = Convert.ToInt64(LaunchTests.Sql("INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionNetWeight], [fldTransactionSold], [fldExternalSerial], [fldTransactionExpiryDate], [fldTransactionDateTime], [fldTransactionPieces], [fldTransactionStateID], [fldTransactionOrderID]) VALUES ('LAMB1', 12.5, 0, '" + Label(intSerial) + "', '2030-01-01', GETDATE(), 1, 1, 0); SELECT SCOPE_IDENTITY();"));
			LaunchTests.Sql("INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (" + lngID + ", " + intLocation + ")");
			return lngID;
		}

		/// <summary>The GS1-128 carton label of LAMB1 (GTIN, 12.5 kg, serial).</summary>
		private static string Label(int intSerial) => "0109310000000018310301250021" + intSerial;

		[Fact]
		public void AssociatePrimaryBarcode_TypedSearchOfTwoMatches_NewEanSaved()
		{
			Open<AssociatePrimaryBarcodePageModel>();
			string strSearch = Field("SearchBar");

			string strPage = Do("set " + strSearch + " lamb", "enter " + strSearch);
			// Searching "lamb" must list exactly two "Lamb" labels and a total of 2.
			Assert.Equal(2, Regex.Matches(strPage, "Label \"Lamb ").Count);
			Assert.Contains("Label \"Total: 2\"", strPage);
			Do("tap " + Field("Lamb rack"));
			// The assert below shows the row tapped is LAMB2.
			Do("set " + Field("Entry") + " 9310000000057", "tap Save");

			Assert.Equal(9310000000057L, Convert.ToInt64(LaunchTests.Sql("SELECT [fldProductEANBarcode] FROM [PRODUCT] WHERE [fldProductCode] = 'LAMB2'")));
		}

		[Fact]
		public void StockTransfer_TwoCartonsDispatchedToTransit_ReceivedAtTheLocationChosenInThePopup()
		{
			long lngFirst = Carton(7101, 1);
			long lngSecond = Carton(7102, 1);
			Open<StockTransferPageModel>();

			Do("scan " + Label(7101) + " GS1_128", "scan " + Label(7102) + " GS1_128", "tap Dispatch");
			// After dispatch, both cartons must have location 9 in TransactionAdditional.
			Assert.Equal(2L, Convert.ToInt64(LaunchTests.Sql("SELECT COUNT(*) FROM [TransactionAdditional] WHERE [fldPalletLocationID] = 9 AND [fldTransactionID] IN (" + lngFirst + ", " + lngSecond + ")")));
			// Choosing DESPATCH in the popup and scanning the same labels again receives them.
			Do("tap Location", "tap DESPATCH", "tap Select", "scan " + Label(7101) + " GS1_128", "scan " + Label(7102) + " GS1_128");

			Assert.Equal(2L, Convert.ToInt64(LaunchTests.Sql("SELECT COUNT(*) FROM [StockTransfer] WHERE [StockTransferType] = 'RECEIVED' AND [fldStockTakeLocationID] = 2 AND [fldTransactionID] IN (" + lngFirst + ", " + lngSecond + ")")));
		}

		[Fact]
		public void PalletLocationQuery_ClearBothPalletsOfABay_OneWithoutLocatedCartons_BothToTheStockLocation()
		{
			long lngID = Carton(7201, 2);
			long lngLost = Carton(7202, 2);
			// Removing the second carton's TransactionAdditional row leaves pallet 702 without a
			// located carton, while 701 keeps one.
			LaunchTests.Sql("SET IDENTITY_INSERT [PALLET] ON; INSERT INTO [PALLET] ([fldPalletID], [fldPalletLocationID], [fldPalletQuantity], [fldPalletWeight], [fldPalletBayCode], [fldPalletProductDescription]) VALUES (701, 2, 1, 12.5, '2-B-1', 'Lamb leg'), (702, 2, 1, 10, '2-B-1', 'Lamb rack'); SET IDENTITY_INSERT [PALLET] OFF; "
				+ "INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold]) VALUES (701, " + lngID + ", 0), (702, " + lngLost + ", 0); DELETE FROM [TransactionAdditional] WHERE [fldTransactionID] = " + lngLost);
			Open<Views.Pallets.PalletLocationQueryPageModel>();

			Do("scan 2-B-1 CODE39");
			foreach (string strPallet in new[] { "701", "702" })
			{
				// Each pallet row is swiped, the prompt answered yes, then the grid tapped.
				Do("swipe " + Field(strPallet));
				Do("answer yes", "tap " + Field("Grid"));
			}

			Assert.Equal(0L, Convert.ToInt64(LaunchTests.Sql("SELECT COUNT(*) FROM [PALLET] WHERE [fldPalletID] IN (701, 702) AND [fldPalletLocationID] <> 1")));
			Assert.Equal(1L, Convert.ToInt64(LaunchTests.Sql("SELECT [fldPalletLocationID] FROM [TransactionAdditional] WHERE [fldTransactionID] = " + lngID)));
			// Alerts are checked for a null-reference message, which the unlocated carton of 702
			// could raise.
			Assert.DoesNotContain("Object reference", string.Join(" / ", AndroidDevice.AlertsShown));
		}

		[Fact]
		public void OrderAdjustment_CreditTapped_TwoProductsCredited()
		{
			LaunchTests.Sql("UPDATE [PRODUCT] SET [fldProductFrozen] = 0, [fldProductValue] = 12 WHERE [fldProductCode] IN ('LAMB1', 'BEEF1')");
			// The order goes into the SMSDroid_Test database, which the credit queries also read.
			int intOrderID = Convert.ToInt32(LaunchTests.Sql("INSERT INTO [Orders] ([CompanyID], [OrderNo]) VALUES (1, 'SO7'); SELECT SCOPE_IDENTITY();", "SMSDroid_Test"));
			Open<Views.Order_Picking.FulfilledOrdersPageModel>();
			Do("scan " + intOrderID + " CODE128");
			WaitFor(() => LaunchTests.CurrentPage().BindingContext is Views.Order_Picking.OrderAdjustmentPageModel);
			var oamAdjust = (Views.Order_Picking.OrderAdjustmentPageModel)LaunchTests.CurrentPage().BindingContext;

			Assert.Contains("RadioButton \"CREDIT\": on", Do("tap CREDIT"));
			// Answers are queued before each scan. The quantities 2 and 1 credit as -2 and -1, so
			// the checked sum is -3.
			Do("answer 2", "scan " + Label(7301) + " GS1_128");
			// Each scan adds a credit line in the background, so the test waits for the count and
			// for IsBusy to clear.
			WaitFor(() => oamAdjust.CreditDetailList.Count == 1 && !oamAdjust.IsBusy);
			Do("answer 1", "scan 01093000000000263103012500217302 GS1_128");
			WaitFor(() => oamAdjust.CreditDetailList.Count == 2 && !oamAdjust.IsBusy);

			string strCredit = "FROM [OrdersDetails] WHERE [OrderID] IN (SELECT [OrderID] FROM [Orders] WHERE [CreditInvoiceNum] = '" + intOrderID + "')";
			Assert.Equal(2L, Convert.ToInt64(LaunchTests.Sql("SELECT COUNT(*) " + strCredit, "SMSDroid_Test")));
			Assert.Equal(-3m, Convert.ToDecimal(LaunchTests.Sql("SELECT SUM([OrderItemQuantity]) " + strCredit, "SMSDroid_Test")));
		}
	}
}
