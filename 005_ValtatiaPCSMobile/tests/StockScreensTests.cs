/*
 * Runs the Product Level, PLU Stocktake By Location and Stock Transfer screens against
 * StockFixture's shared rows. Each test adds its own rows, logs in and opens the page model, then
 * scans and taps. It checks the result in the database or on the model. Find, Tap and Pick touch
 * views only on the main thread. Every confirmation answer is queued before the action that asks
 * for it, in the order the dialogs come.
 */
using System;
using System.Linq;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The stock screens built from their code pieces (Product Level, Stock Transfer), as an operator
	/// uses them: from the main container, with rows made in the SQL Server stand-in, through the
	/// page and the hardware scanner.
	/// </summary>
	[Collection("Stock")]
	public class StockScreensTests
	{
		readonly StockFixture m_sfFixture;

		public StockScreensTests(StockFixture sfFixture)
		{
			m_sfFixture = sfFixture;
			AppUser.Login(sfFixture);
		}

		/// <summary>
		/// First throws if no view matches. The match happens on the main thread, and the view is
		/// carried out through the closure.
		/// </summary>
		static T Find<T>(Func<T, bool> fnWhich) where T : View
		{
			T vwFound = null;
			AppUser.OnMain(() => vwFound = StockJobsTests.Descendants(AppUser.Page).OfType<T>().First(fnWhich));
			return vwFound;
		}

		static void Tap(string strButton)
		{
			// Only a visible button with this exact text is clicked.
			Button btnButton = Find<Button>(b => b.Text == strButton && b.IsVisible);
			AppUser.OnMain(() => ((IButtonController)btnButton).SendClicked());
		}

		/// <summary>Picks the location of that name in the picker (as a tap on it does).</summary>
		static void Pick(Picker pckPicker, string strLocation)
		{
			AppUser.OnMain(() =>
			{
				// The picker's items must be PalletLocation rows, and First throws if the name is
				// missing. Unfocus ends the picker's focus, as closing its dialog would, for code
				// that reacts then.
				pckPicker.SelectedItem = pckPicker.ItemsSource.Cast<PalletLocation>().First(l => l.PalletLocationDescription == strLocation);
				pckPicker.Unfocus();
			});
		}

		[Fact]
		public void ProductLevel_CartonScannedAtALocation_IsTheLevelThere()
		{
			long lngCounted = m_sfFixture.Carton(6001);
			long lngMissing = m_sfFixture.Carton(6002);
			// Both cartons are at CHILLER 2, but only 6001 is scanned below.
			m_sfFixture.Run("INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (" + lngCounted + ", 2), (" + lngMissing + ", 2)");
			AppUser.Open<ProductLevelPageModel>();

			AppUser.Scan(StockFixture.Label(6001));
			// A scan before a location is chosen gets this prompt instead of a count.
			StockJobsTests.Shows("Please select a level location or All!");
			// The picker to use is the enabled one whose parent is shown.
			Pick(Find<Picker>(p => p.IsEnabled && ((VisualElement)p.Parent).IsVisible), "CHILLER 2");
			AppUser.Scan(StockFixture.Label(6001));
			StockJobsTests.Shows("1");
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			// Update Level asks for confirmation, and the Yes is queued just above.
			Tap("Update Level");

			// The unscanned carton at the location is marked sold; the scanned one stays in stock.
			AppUser.WaitFor(() => Convert.ToBoolean(m_sfFixture.Run("SELECT [fldTransactionSold] FROM [TRANSACTION] WHERE [fldTransactionID] = " + lngMissing)));
			Assert.True(Convert.ToBoolean(m_sfFixture.Run("SELECT [fldTransactionSold] FROM [TRANSACTION] WHERE [fldTransactionID] = " + lngMissing)));
			Assert.False(Convert.ToBoolean(m_sfFixture.Run("SELECT [fldTransactionSold] FROM [TRANSACTION] WHERE [fldTransactionID] = " + lngCounted)));
		}

		/// <summary>
		/// PLU Stocktake By Location for a product whose only carton is at the location of its
		/// category: the carton is scanned, then cleared, and the count committed; the carton is sold
		/// and the product's stored level and weight fall to zero.
		/// </summary>
		[Fact]
		public void ProductLocation_LastCartonClearedAndCommitted_LevelIsZero()
		{
			// The category shares its name with pallet location 2. Because the fixture is shared,
			// MAX picks the newest such category when there are several.
			m_sfFixture.Run("INSERT INTO [ProductCategory] ([fldProductCategoryDescription], [fldProductCategoryActive]) VALUES ('CHILLER 2', 1)");
			m_sfFixture.Run("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive], [fldProductCategoryID], [fldProductLevel], [fldProductLevelWeight]) SELECT 'VEAL1', '931000000003', 'Veal rack', 'V1', 1, MAX([fldProductCategoryID]), 1, 12.5 FROM [ProductCategory]; INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('VEAL1', '1')");
			// Same layout as StockFixture.Label (weight group 012500, serial 6201), but with a
			// different GTIN, since Label always builds LAMB1's.
			string strLabel = "0109310000000032" + "3103012500" + "21" + "6201";
			long lngID = Convert.ToInt64(m_sfFixture.Run("INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionNetWeight], [fldTransactionSold], [fldExternalSerial], [fldTransactionExpiryDate], [fldTransactionDateTime], [fldTransactionPieces], [fldTransactionStateID], [fldTransactionOrderID]) VALUES ('VEAL1', 12.5, 0, '" + strLabel + "', '2030-01-01', GETDATE(), 1, 1, 0); SELECT SCOPE_IDENTITY();"));
			m_sfFixture.Run("INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (" + lngID + ", 2)");
			// Logs in again after the new product and carton exist, before the page opens.
			AppUser.Login(m_sfFixture);
			var plmLocation = AppUser.Open<Views.Products.ProductLocationPageModel>();

			// Each of the scan, Clear All and Commit asks for confirmation, so a Yes is queued
			// before each one.
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			AppUser.Scan(strLabel);
			AppUser.WaitFor(() => plmLocation.NewLevel == 1 && !plmLocation.IsBusy);
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			// Clear All is a toolbar item, so its command is run directly.
			AppUser.OnMain(() => AppUser.Page.ToolbarItems.First(t => t.Text == "Clear All").Command.Execute(null));
			AppUser.WaitFor(() => plmLocation.NewLevel == 0 && !plmLocation.IsBusy);
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			Tap("Commit");

			AppUser.WaitFor(() => Android.StandIn.AndroidDevice.AlertsShown.Any(a => a.Contains("Stock Commited")));
			Assert.True(Convert.ToBoolean(m_sfFixture.Run("SELECT [fldTransactionSold] FROM [TRANSACTION] WHERE [fldTransactionID] = " + lngID)), string.Join(" / ", Android.StandIn.AndroidDevice.AlertsShown));
			Assert.Equal(0, Convert.ToInt32(m_sfFixture.Run("SELECT [fldProductLevel] FROM [PRODUCT] WHERE [fldProductCode] = 'VEAL1'")));
			Assert.Equal(0m, Convert.ToDecimal(m_sfFixture.Run("SELECT [fldProductLevelWeight] FROM [PRODUCT] WHERE [fldProductCode] = 'VEAL1'")));

			// A non-traceable product with three units there, its EAN-13 scanned for 1 and then for 2 more.
			m_sfFixture.Run("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive], [fldProductCategoryID]) SELECT 'SALT1', '9310000000056', 'Salt', 'S1', 1, MAX([fldProductCategoryID]) FROM [ProductCategory]; INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('SALT1', '0')");
			for (int intUnit = 0; intUnit < 3; intUnit++)
				m_sfFixture.Run("INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionNetWeight], [fldTransactionSold], [fldTransactionExpiryDate], [fldTransactionDateTime], [fldTransactionPieces], [fldTransactionStateID], [fldTransactionOrderID]) VALUES ('SALT1', 1, 0, '2030-01-01', GETDATE(), 1, 1, 0); INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (SCOPE_IDENTITY(), 2)");
			AppUser.Login(m_sfFixture);
			plmLocation = AppUser.Open<Views.Products.ProductLocationPageModel>();
			// Answers are used in order: Yes to the first prompt, then "1" as the count. The
			// second scan takes "2", giving a level of 1 + 2 = 3.
			foreach (object objAnswer in new object[] { true, "1" })
				Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(objAnswer);
			AppUser.Scan("9310000000056", "EAN13");
			AppUser.WaitFor(() => plmLocation.NewLevel == 1 && !plmLocation.IsBusy);
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue("2");
			AppUser.Scan("9310000000056", "EAN13");
			AppUser.WaitFor(() => plmLocation.NewLevel == 3 && !plmLocation.IsBusy);
			Assert.Equal(3, plmLocation.NewLevel);
		}

		/// <summary>
		/// Dispatch puts the cartons in transit (a location both tables hold, as the list reads the
		/// stocktake location); receiving them at the chosen destination moves them there.
		/// </summary>
		[Fact]
		public void StockTransfer_TwoCartonsDispatchedAndReceived_AreAtTheChosenLocation()
		{
			long lngFirst = m_sfFixture.Carton(6101);
			long lngSecond = m_sfFixture.Carton(6102);
			// Location 9 is added to both tables, so a carton placed in transit also appears in
			// the list read from stocktake locations.
			m_sfFixture.Run("INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (" + lngFirst + ", 1), (" + lngSecond + ", 1); SET IDENTITY_INSERT [PalletLocation] ON; INSERT INTO [PalletLocation] ([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive]) VALUES (9, 'Transit', 1); SET IDENTITY_INSERT [PalletLocation] OFF; INSERT INTO [StockTakeLocation] VALUES (9, 'TRANSIT')");
			// Each scan adds one 12.5 kg carton to the running line (12.500, then 25.000). Both
			// cartons must end at intLocation.
			void ScanBoth(int intLocation)
			{
				AppUser.Scan(StockFixture.Label(6101));
				StockJobsTests.Shows("Cartons: 1   Weight: 12.500");
				AppUser.Scan(StockFixture.Label(6102));
				StockJobsTests.Shows("Cartons: 2   Weight: 25.000");
				Assert.Equal(2L, Convert.ToInt64(m_sfFixture.Run("SELECT COUNT(*) FROM [TransactionAdditional] WHERE [fldPalletLocationID] = " + intLocation + " AND [fldTransactionID] IN (" + lngFirst + ", " + lngSecond + ")")));
			}
			StockTransferPageModel stpmTransfer = AppUser.Open<StockTransferPageModel>();
			// Before Dispatch, scans put the cartons in transit (9).
			ScanBoth(9);

			Tap("Dispatch");
			// After Dispatch the page offers Receive. DESPATCH, stocktake ID 2, is then picked as
			// the destination.
			StockJobsTests.Shows("Receive");
			Tap("Location");
			AppUser.OnMain(() => Find<ListView>(l => true).SelectedItem = stpmTransfer.PalletLocationList.First(l => l.StockTakeLocationDescription == "DESPATCH"));
			Tap("Select");
			// These scans receive the cartons at location 2.
			ScanBoth(2);

			// Receiving logs one RECEIVED StockTransfer row per carton at location 2.
			Assert.Equal(2L, Convert.ToInt64(m_sfFixture.Run("SELECT COUNT(*) FROM [StockTransfer] WHERE [StockTransferType] = 'RECEIVED' AND [fldStockTakeLocationID] = 2 AND [fldTransactionID] IN (" + lngFirst + ", " + lngSecond + ")")));
		}

		/// <summary>
		/// A scanned pallet label moves the pallet's cartons and lists them, also where the screen is
		/// not reloaded after each scan (PCSMobileStockTransferReloadScreen FALSE, downloaded at
		/// login). The Transit rows are the ones StockTransfer_TwoCartonsDispatchedAndReceived makes;
		/// they are removed again when made here, so that test can make them either way.
		/// </summary>
		[Fact]
		public void StockTransfer_PalletScanned_ItsCartonsAreListed()
		{
			long lngFirst = m_sfFixture.Carton(6201);
			long lngSecond = m_sfFixture.Carton(6202);
			// Pallet 621 holds both cartons, 25 kg in all, at location 1.
			m_sfFixture.Run("INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (" + lngFirst + ", 1), (" + lngSecond + ", 1); SET IDENTITY_INSERT [PALLET] ON; INSERT INTO [PALLET] ([fldPalletID], [fldPalletLocationID], [fldPalletQuantity], [fldPalletWeight]) VALUES (621, 1, 2, 25); SET IDENTITY_INSERT [PALLET] OFF; "
				+ "INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold]) VALUES (621, " + lngFirst + ", 0), (621, " + lngSecond + ", 0)");
			// Transit rows are made only if absent, and only those made here are removed in
			// finally.
			bool blnTransit = Convert.ToInt32(m_sfFixture.Run("SELECT COUNT(*) FROM [PalletLocation] WHERE [fldPalletLocationID] = 9")) == 0;
			if (blnTransit)
				m_sfFixture.Run("SET IDENTITY_INSERT [PalletLocation] ON; INSERT INTO [PalletLocation] ([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationActive]) VALUES (9, 'Transit', 1); SET IDENTITY_INSERT [PalletLocation] OFF; INSERT INTO [StockTakeLocation] VALUES (9, 'TRANSIT')");
			// Delete then insert keeps a single config row; the login that follows downloads it.
			m_sfFixture.Run("DELETE FROM [CONFIG] WHERE [fldConfigKey] = 'PCSMobileStockTransferReloadScreen'; INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue]) VALUES ('PCSMobileStockTransferReloadScreen', 'FALSE')");
			try
			{
				AppUser.Login(m_sfFixture);
				AppUser.Open<StockTransferPageModel>();

				// The scanned code carries 621, the pallet made above.
				AppUser.Scan("000" + "0000000" + "000000621" + "0");

				StockJobsTests.Shows("Cartons: 2   Weight: 25.000");
				// The pallet itself moves to transit, not only its cartons.
				Assert.Equal(9L, Convert.ToInt64(m_sfFixture.Run("SELECT [fldPalletLocationID] FROM [PALLET] WHERE [fldPalletID] = 621")));
			}
			finally
			{
				// Runs even if an assert fails, so the config row does not reach later tests.
				m_sfFixture.Run("DELETE FROM [CONFIG] WHERE [fldConfigKey] = 'PCSMobileStockTransferReloadScreen'");
				if (blnTransit)
					m_sfFixture.Run("DELETE FROM [PalletLocation] WHERE [fldPalletLocationID] = 9; DELETE FROM [StockTakeLocation] WHERE [fldStockTakeLocationID] = 9");
			}
		}
	}
}
