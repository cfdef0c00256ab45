/*
 * Drives pallet build and stocktake from the main container, as an operator would, using cartons
 * and rows that StockFixture writes to SQL Server. Each test opens a menu page model and picks a
 * location in its first picker. It then scans carton labels, answers the confirmation alerts it
 * has queued in advance, and checks the resulting rows with SQL.
 */
using System;
using System.Linq;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// Pallet build and stocktake as an operator does them: from the main container, with rows made
	/// in the SQL Server stand-in, through the pages and the hardware scanner.
	/// </summary>
	[Collection("Stock")]
	public class PalletStocktakeTests
	{
		readonly StockFixture m_sfFixture;

		public PalletStocktakeTests(StockFixture sfFixture)
		{
			m_sfFixture = sfFixture;
			// xUnit builds a new instance of the class for every test, so each test starts with
			// this login.
			AppUser.Login(sfFixture);
		}

		/// <summary>Taps the button on the page on top that shows the text (or runs the command).</summary>
		static void Tap(Func<Button, bool> fnWhich)
		{
			// Clicks the first button under the top page that matches, on the main thread. If
			// nothing matches, First throws and the test fails at this point.
			AppUser.OnMain(() => ((IButtonController)StockJobsTests.Descendants(AppUser.Page).OfType<Button>().First(fnWhich)).SendClicked());
			// The condition never holds, so this only gives the main thread up to the one-unit
			// limit to finish the click's async work.
			AppUser.WaitFor(() => false, 1);
		}

		[Fact]
		public void PalletBuild_TwoScannedCartons_PrintedAndCompleted()
		{
			long lngFirst = m_sfFixture.Carton(6001), lngSecond = m_sfFixture.Carton(6002);
			// Label type 4 is the one the pallet label print job is filed under; the last
			// assertion reads it back.
			m_sfFixture.Run("INSERT INTO [MobileLabelTypes] ([Enabled], [MobileLabelTypeID], [LabelName]) VALUES (1, 4, 'PalletLabel')");
			AppSettings.Instance.MobilePrintingAvailable = AppSettings.Instance.MobilePrinterAvailable = true;
			PalletBuildMenuPageModel pbmMenu = AppUser.Open<PalletBuildMenuPageModel>();

			Tap(b => b.Text == "Build Pallet");
			// Setting SelectedIndex assumes the picker lists the locations in the same order as
			// PalletLocations. A description that is not found gives -1, which leaves nothing
			// selected.
			AppUser.OnMain(() => StockJobsTests.Descendants(AppUser.Page).OfType<Picker>().First().SelectedIndex = pbmMenu.PalletLocations.FindIndex(l => l.PalletLocationDescription == "CHILLER 2"));
			Tap(b => b.Command == pbmMenu.NewPalletCommand);
			AppUser.WaitFor(() => AppUser.Page is PalletBuildPage);
			var pbmPallet = (PalletBuildPageModel)AppUser.Page.BindingContext;
			AppUser.Scan(StockFixture.Label(6001));
			AppUser.WaitFor(() => pbmPallet.ProductList?.Count == 1);
			AppUser.Scan(StockFixture.Label(6002));
			StockJobsTests.Shows("25.000");
			// Each alert answer is queued just before the tap that raises the question, so the Yes
			// goes to that question.
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			Tap(b => b.Text == "Print Label");
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			Tap(b => b.Text == "Complete");

			AppUser.WaitFor(() => AppUser.Page is PalletBuildMenuPage);
			Assert.IsType<PalletBuildMenuPage>(AppUser.Page);
			// Both cartons must carry the same pallet ID in PalletDetails, which shows that they
			// were built onto one pallet.
			long lngPallet = Convert.ToInt64(m_sfFixture.Run("SELECT [fldPalletID] FROM [PalletDetails] WHERE [fldTransactionID] = " + lngFirst));
			Assert.Equal(lngPallet, Convert.ToInt64(m_sfFixture.Run("SELECT [fldPalletID] FROM [PalletDetails] WHERE [fldTransactionID] = " + lngSecond)));
			// Expected form is quantity|weight|completed|location. For example, 2 cartons, 25 kg
			// matching the "25.000" shown, completed 1, and location ID 2.
			Assert.Equal("2|25|1|2", m_sfFixture.Run("SELECT CONCAT(CAST([fldPalletQuantity] AS INT), '|', CAST([fldPalletWeight] AS INT), '|', [fldPalletCompleted], '|', [fldPalletLocationID]) FROM [PALLET] WHERE [fldPalletID] = " + lngPallet));
			Assert.Equal(lngPallet.ToString(), m_sfFixture.Run("SELECT [PrimaryKey] FROM [MobileLabelPrintJobs] WHERE [MobileLabelTypeID] = 4"));
		}

		[Fact]
		public void Stocktake_TwoCountedCartons_Uploaded()
		{
			m_sfFixture.Carton(6101);
			// The second argument is also passed to Label for the same carton, so the scanned code
			// matches this row. The page then shows 10.000 for it.
			m_sfFixture.Carton(6102, 10m);
			StocktakeMenuPageModel smpMenu = AppUser.Open<StocktakeMenuPageModel>();

			Tap(b => b.Text == "Start Counting");
			AppUser.OnMain(() => StockJobsTests.Descendants(AppUser.Page).OfType<Picker>().First().SelectedIndex = smpMenu.StocktakeLocations.FindIndex(l => l.StockTakeLocationDescription == "DESPATCH"));
			Tap(b => b.Command == smpMenu.StartCountingCommand);
			AppUser.WaitFor(() => AppUser.Page is StocktakePage);
			var spmCount = (StocktakePageModel)AppUser.Page.BindingContext;
			AppUser.Scan(StockFixture.Label(6101));
			AppUser.WaitFor(() => spmCount.LimitStocktakeDetailList?.Count == 1);
			AppUser.Scan(StockFixture.Label(6102, 10m));
			StockJobsTests.Shows("10.000");
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			AppUser.OnMain(() => ((IMenuItemController)AppUser.Page.ToolbarItems.First(t => t.Text == "Upload")).Activate());

			// Waits until the upload has written both rows before it checks where they went.
			AppUser.WaitFor(() => Convert.ToInt32(m_sfFixture.Run("SELECT COUNT(*) FROM [STOCKTAKE]")) == 2);
			Assert.Equal(2, Convert.ToInt32(m_sfFixture.Run("SELECT COUNT(*) FROM [STOCKTAKE] WHERE [fldStockTakeLocationID] = 2 AND [StockTakeScannedCode] IN ('" + StockFixture.Label(6101) + "', '" + StockFixture.Label(6102, 10m) + "')")));
		}
	}
}
