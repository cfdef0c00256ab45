/*
 * Seeds the stock rows shared by the stock screen tests and drives those screens the way an
 * operator does. StockFixture runs StartFixture's setup first, then adds states, locations,
 * products and a supplier. It also gives tests Run, Carton and Label so they can add their own
 * rows and build matching scans. The "Stock" collection hands one StockFixture to every class
 * marked with it, so rows persist between tests; each test therefore uses its own carton serials
 * and pallet numbers. Each test opens a page model through AppUser, scans or taps, then waits on
 * page texts or database values. Any dialog answer is queued before the action that raises it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Data_View;
using Valtatia.PCS.Mobile.Views.Pallets;
using Valtatia.PCS.Mobile.Views.Products;
using Valtatia.PCS.Mobile.Views.Barcode_Association;
using Xamarin.Forms;
using Xunit;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// StartFixture's databases with the stock rows the stock screens read: transaction states,
	/// two pallet locations (one the default) and two stocktake locations.
	/// </summary>
	public class StockFixture : StartFixture, IAsyncLifetime
	{
		/// <summary>
		/// Declaring IAsyncLifetime again on this class makes the interface map to this method
		/// instead of the base one. The base call must come first so the databases and tables exist
		/// before any insert.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();
			// Carton writes state ID 1 for an unsold carton and 2 for a sold one, and relies on
			// these two rows.
			Run("INSERT INTO [TRANSACTIONSTATE] ([fldTransactionStateDescription], [fldTransactionStateActive]) VALUES ('Stock', 1), ('Sold', 1)");
			// IDENTITY_INSERT fixes the IDs so tests can name locations by number.
			// PalletLocationQuery expects a cleared pallet to end at 1, and the stock screen tests
			// place cartons at 2.
			Run("SET IDENTITY_INSERT [PalletLocation] ON; INSERT INTO [PalletLocation] ([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationLabel], [fldPalletLocationActive]) VALUES (1, 'STOCK', 'STK', 1), (2, 'CHILLER 2', 'CH2', 1); SET IDENTITY_INSERT [PalletLocation] OFF");
			// Inserted by position as (ID, description). The stock transfer test receives at
			// 'DESPATCH', which is ID 2 here.
			Run("INSERT INTO [StockTakeLocation] VALUES (1, 'FREEZER'), (2, 'DESPATCH')");
			// The labels' GTIN 09310000000018 names the product by its EAN without check digit.
			Run("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive]) VALUES ('LAMB1', '931000000001', 'Lamb leg', 'L1', 1), ('GOAT1', '931000000002', 'Goat dice', 'G1', 1); INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('LAMB1', '1')");
			// BarcodeAssociation finds this row by typing "smith" and tapping "Smith Farms".
			Run("INSERT INTO [Supplier] ([fldSupplierName], [fldSupplierCode], [fldSupplierActive]) VALUES ('Smith Farms', 'SMI', 1)");
		}

		/// <summary>Runs a statement on the PCS (or SMS) database; returns the first value it selects.</summary>
		public object Run(string strSql, bool blnSms = false) => Sql(blnSms ? SmsConnection : PcsConnection, strSql);

		/// <summary>A carton of LAMB1 in stock (its label's barcode as external serial); returns its ID.</summary>
		public long Carton(int intSerial, decimal decKg = 12.5m, bool blnSold = false)
		{
			// The weight is written with the invariant culture so a decimal comma can never reach
			// the SQL. SCOPE_IDENTITY() comes back as a decimal, hence Convert.ToInt64. A sold
			// carton gets both the sold flag and state 2; every carton starts with order ID 0. As
			// an example, Label(5001, 12.5m) gives 12.5 × 1000 = 12500, written "012500", then
			// "21" and "5001".
			return Convert.ToInt64(Run("INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionNetWeight], [fldTransactionSold], [fldExternalSerial], [fldTransactionExpiryDate], [fldTransactionDateTime], [fldTransactionPieces], [fldTransactionStateID], [fldTransactionOrderID]) VALUES ('LAMB1', "
				+ decKg.ToString(System.Globalization.CultureInfo.InvariantCulture) + ", " + (blnSold ? 1 : 0) + ", '" + Label(intSerial, decKg) + "', '2030-01-01', GETDATE(), 1, " + (blnSold ? 2 : 1) + ", 0); SELECT SCOPE_IDENTITY();"));
		}

		/// <summary>The GS1-128 carton label of LAMB1: GTIN, net kg (3 decimals), serial.</summary>
		public static string Label(int intSerial, decimal decKg = 12.5m) => "0109310000000018" + "3103" + ((int)(decKg * 1000)).ToString("D6") + "21" + intSerial;
	}

	/// <summary>
	/// Classes marked [Collection("Stock")] share one StockFixture and run one after another rather
	/// than in parallel.
	/// </summary>
	[CollectionDefinition("Stock")]
	public class StockCollection : ICollectionFixture<StockFixture>
	{
	}

	/// <summary>
	/// The stock jobs as an operator does them: from the main container, with rows made in the
	/// SQL Server stand-in, through the pages and the hardware scanner.
	/// </summary>
	[Collection("Stock")]
	public class StockJobsTests
	{
		readonly StockFixture m_sfFixture;

		/// <summary>
		/// xUnit makes a new instance for every test, so each test starts logged in afresh.
		/// </summary>
		public StockJobsTests(StockFixture sfFixture)
		{
			m_sfFixture = sfFixture;
			AppUser.Login(sfFixture);
		}

		/// <summary>The texts the page shows (labels, entries, buttons), in layout order.</summary>
		internal static List<string> Texts(Element eElement)
		{
			var lstTexts = new List<string>();
			// Elements are walked on the main thread; only the finished list comes back to the
			// test thread.
			AppUser.OnMain(() => Collect(eElement, lstTexts));
			return lstTexts;
		}

		/// <summary>
		/// A Label counts only if its own IsVisible is true, so a visible label inside a hidden
		/// parent is still collected. Input views add whatever their Text property holds, read by
		/// reflection (null if it has none). Buttons are added whether shown or not.
		/// </summary>
		static void Collect(Element eElement, List<string> lstTexts)
		{
			foreach (Element eChild in Descendants(eElement))
			{
				if (eChild is Label lbl && lbl.IsVisible) lstTexts.Add(lbl.Text);
				else if (eChild is InputView iv) lstTexts.Add(iv.GetType().GetProperty("Text")?.GetValue(iv) as string);
				else if (eChild is Button btn) lstTexts.Add(btn.Text);
			}
		}

		/// <summary>
		/// Pre-order walk that yields the element itself first. The children are copied with ToList
		/// so a page that changes its tree mid-walk cannot break the enumeration.
		/// </summary>
		internal static IEnumerable<Element> Descendants(Element eElement)
		{
			yield return eElement;
			foreach (Element eChild in ((IElementController)eElement).LogicalChildren.ToList())
				foreach (Element eDescendant in Descendants(eChild))
					yield return eDescendant;
		}

		/// <summary>Swipes the first row of the named grid and taps its swipe view, answering Yes.</summary>
		static void SwipeAndTap(string strGrid)
		{
			// Queued before the swipe, because the tapped swipe item raises a confirmation that
			// takes this answer.
			Android.StandIn.AndroidDevice.AlertAnswers.Enqueue(true);
			AppUser.OnMain(() =>
			{
				// The first view under the grid that has a swipe recognizer is taken as the first
				// row.
				var vwRow = Descendants(AppUser.Page.FindByName<View>(strGrid)).OfType<View>().First(v => v.GestureRecognizers.OfType<SwipeGestureRecognizer>().Any());
				vwRow.GestureRecognizers.OfType<SwipeGestureRecognizer>().First(g => g.Direction == SwipeDirection.Left).SendSwiped(vwRow, SwipeDirection.Left);
				// After the left swipe, the first tap recognizer under the grid that has a command
				// is taken as the revealed swipe item. It is run with its own parameter, as a real
				// tap would do.
				var tgrTap = Descendants(AppUser.Page.FindByName<View>(strGrid)).OfType<View>().SelectMany(v => v.GestureRecognizers.OfType<TapGestureRecognizer>()).First(g => g.Command != null);
				tgrTap.Command.Execute(tgrTap.CommandParameter);
			});
		}

		/// <summary>Types into the named auto-complete box and taps the suggestion showing the text.</summary>
		static void Pick(string strBox, string strTyped, string strSuggestion)
		{
			AppUser.OnMain(() =>
			{
				var sacBox = AppUser.Page.FindByName<Syncfusion.SfAutoComplete.XForms.SfAutoComplete>(strBox);
				// Setting Text fills the suggestion list. The suggestion must be a tappable view
				// holding a Label whose text equals strSuggestion exactly.
				sacBox.Text = strTyped;
				var vwSuggestion = Descendants(sacBox).OfType<View>().First(v => v.GestureRecognizers.OfType<TapGestureRecognizer>().Any() && Descendants(v).OfType<Label>().Any(l => l.Text == strSuggestion));
				vwSuggestion.GestureRecognizers.OfType<TapGestureRecognizer>().First().SendTapped(vwSuggestion);
			});
		}

		/// <summary>Waits until the page on top shows the text; fails with the alerts the app gave.</summary>
		internal static void Shows(string strText)
		{
			// The wait itself is not trusted to fail. The assert that follows does, and it lists
			// the alerts and texts on screen to show why.
			AppUser.WaitFor(() => Texts(AppUser.Page).Contains(strText));
			Assert.True(Texts(AppUser.Page).Contains(strText), strText + " not shown; alerts: " + string.Join(" / ", Android.StandIn.AndroidDevice.AlertsShown) + "; texts: " + string.Join(" | ", Texts(AppUser.Page)));
		}

		[Fact]
		public void CartonQuery_ScannedLabel_ShowsTheCarton()
		{
			// Carton 5001 is linked to pallet 77 only through PalletDetails; no PALLET row is
			// needed for the query to show it.
			long lngID = m_sfFixture.Carton(5001);
			m_sfFixture.Run("INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold]) VALUES (77, " + lngID + ", 0)");
			AppUser.Open<CartonQueryPageModel>();

			// The carton is found by its label, which Carton stored as the external serial.
			AppUser.Scan(StockFixture.Label(5001));

			Shows(lngID.ToString());
			Assert.Contains("LAMB1", Texts(AppUser.Page));
			Assert.Contains("77", Texts(AppUser.Page));
		}

		[Fact]
		public void PalletLocationQuery_ClearPallet_MovesItToTheStockLocation()
		{
			long lngID = m_sfFixture.Carton(5101);
			// Pallet 301 sits at CHILLER 2 (ID 2) with bay code '2-A-1'. Its one carton is also at
			// location 2 in TransactionAdditional.
			m_sfFixture.Run("SET IDENTITY_INSERT [PALLET] ON; INSERT INTO [PALLET] ([fldPalletID], [fldPalletLocationID], [fldPalletQuantity], [fldPalletWeight], [fldPalletBayCode], [fldPalletProductDescription]) VALUES (301, 2, 1, 12.5, '2-A-1', 'Lamb leg'); SET IDENTITY_INSERT [PALLET] OFF; "
				+ "INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold]) VALUES (301, " + lngID + ", 0); INSERT INTO [TransactionAdditional] ([fldTransactionID], [fldPalletLocationID]) VALUES (" + lngID + ", 2)");
			AppUser.Open<PalletLocationQueryPageModel>();
			// The bay code is scanned as CODE39 to list the pallets at that bay.
			AppUser.Scan("2-A-1", "CODE39");
			Shows("CHILLER 2");
			Shows("301");

			SwipeAndTap("dgPallets");

			// Clearing must move the pallet to location 1, keep 2 as the carton's previous
			// location and drop 301 from the list.
			AppUser.WaitFor(() => Convert.ToInt64(m_sfFixture.Run("SELECT [fldPalletLocationID] FROM [PALLET] WHERE [fldPalletID] = 301")) == 1);
			Assert.Equal(1L, Convert.ToInt64(m_sfFixture.Run("SELECT [fldPalletLocationID] FROM [PALLET] WHERE [fldPalletID] = 301")));
			Assert.Equal(2L, Convert.ToInt64(m_sfFixture.Run("SELECT [fldPreviousLocationID] FROM [TransactionAdditional] WHERE [fldTransactionID] = " + lngID)));
			Assert.DoesNotContain("301", Texts(AppUser.Page));
		}

		[Fact]
		public void ProductReturn_SoldCartonScanned_IsBackInStockAndOffItsPallet()
		{
			// A sold 10 kg carton on pallet 401 (detail marked sold), tied to order 1.
			long lngID = m_sfFixture.Carton(5201, 10m, true);
			m_sfFixture.Run("SET IDENTITY_INSERT [PALLET] ON; INSERT INTO [PALLET] ([fldPalletID], [fldPalletQuantity], [fldPalletWeight]) VALUES (401, 1, 10); SET IDENTITY_INSERT [PALLET] OFF; "
				+ "INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold]) VALUES (401, " + lngID + ", 1); "
				+ "UPDATE [TRANSACTION] SET [fldTransactionOrderID] = 1 WHERE [fldTransactionID] = " + lngID);
			// its order's line lists it after a carton whose number starts with its own
			m_sfFixture.Run("INSERT INTO [Product] ([ProductPLUCode]) VALUES ('LAMB1'); INSERT INTO [Orders] ([OrderNo]) VALUES ('SO5'); "
				+ "INSERT INTO [OrdersDetails] ([OrderDetailsID], [OrderID], [ProductID], [OrderItemNote]) VALUES (1, 1, 1, 'SERIAL NO: " + lngID + "0," + lngID + "')", true);
			// The second Run writes to the SMS database (blnSms true).
			AppUser.Open<ProductReturnPageModel>();

			AppUser.Scan(StockFixture.Label(5201, 10m));

			Shows(lngID.ToString());
			Assert.False(Convert.ToBoolean(m_sfFixture.Run("SELECT [fldTransactionSold] FROM [TRANSACTION] WHERE [fldTransactionID] = " + lngID)));
			Assert.Equal(0, Convert.ToInt32(m_sfFixture.Run("SELECT COUNT(*) FROM [PalletDetails] WHERE [fldPalletID] = 401")));
			Assert.Equal(0d, Convert.ToDouble(m_sfFixture.Run("SELECT [fldPalletQuantity] FROM [PALLET] WHERE [fldPalletID] = 401")));
			// Only the exact entry gets an R. With ID 12 the note "SERIAL NO: 120,12" must become
			// "SERIAL NO: 120,R12", and 120, which merely starts with 12, is left alone.
			Assert.Equal("SERIAL NO: " + lngID + "0,R" + lngID, m_sfFixture.Run("SELECT [OrderItemNote] FROM [OrdersDetails] WHERE [OrderID] = 1", true));
		}

		[Fact]
		public void BarcodeAssociation_ProductPickedByName_GetsTheBarcode()
		{
			AppUser.Open<BarcodeAssociationPageModel>();

			Pick("sacProduct", "lamb", "Lamb leg");
			// Product and supplier are chosen by typed text and a tapped suggestion before the
			// barcode is entered.
			Pick("sacSupplier", "smith", "Smith Farms");
			AppUser.OnMain(() =>
			{
				AppUser.Page.FindByName<Entry>("txtBarcode").Text = "5000000000012";
				((IButtonController)AppUser.Page.FindByName<Button>("btnAdd")).SendClicked();
			});

			// Waits for any alert, then checks the last one and that the barcode row names LAMB1.
			AppUser.WaitFor(() => Android.StandIn.AndroidDevice.AlertsShown.Count > 0);
			Assert.Equal("Alert: Barcode has been added successfully!", Android.StandIn.AndroidDevice.AlertsShown.Last());
			Assert.Equal("LAMB1", m_sfFixture.Run("SELECT [fldProductCode] FROM [ProductBarcodes] WHERE [fldProductAltBarcodes] = '5000000000012'"));
		}

		[Fact]
		public void ProductConversion_TwoCartonsIntoTheSearchedProduct_ListedInItsGrid()
		{
			// Two LAMB1 cartons to convert into GOAT1.
			long[] alngIDs = { m_sfFixture.Carton(5401), m_sfFixture.Carton(5402) };
			ProductConversionPageModel pcmConvert = AppUser.Open<ProductConversionPageModel>();
			ReceivingJobsTests.Tap("Search");
			// Search pushes the product search page; its model is kept so its list can be waited
			// on.
			AppUser.WaitFor(() => AppUser.Page.BindingContext is ProductPageModel);
			var ppmProducts = (ProductPageModel)AppUser.Page.BindingContext;
			AppUser.OnMain(() => { Entry entSearch = AppUser.Page.FindByName<Entry>("txtSearch"); entSearch.Text = "GOAT1"; entSearch.SendCompleted(); });
			AppUser.WaitFor(() => ppmProducts.ProductList?.Count > 0 && !ppmProducts.IsBusy);
			// Tapping the first result hands the product back, setting SelectedProductTo on the
			// conversion model.
			ReceivingJobsTests.TapRow(AppUser.Page.FindByName<View>("lvItems"), ppmProducts.ProductList[0]);
			AppUser.WaitFor(() => pcmConvert.SelectedProductTo != null && !pcmConvert.IsBusy);

			View vwGrid = AppUser.Page.FindByName<View>("dgProducts");
			foreach (long lngID in alngIDs)
			{
				// The carton number box is the one Entry placed in grid row 3; Single throws if
				// there is not exactly one. Each foreach pass gets its own lngID, so the lambda
				// types the current carton.
				AppUser.OnMain(() => Descendants(AppUser.Page).OfType<Entry>().Single(e => Grid.GetRow(e) == 3).Text = lngID.ToString());
				ReceivingJobsTests.Tap("Commit");
				AppUser.WaitFor(() => Texts(vwGrid).Contains(lngID.ToString()) && !pcmConvert.IsBusy);
			}

			// One grid row per converted carton, each showing the target product's description.
			Assert.Equal(2, Texts(vwGrid).Count(t => t == "Goat dice"));
			// the source cartons are marked sold
			foreach (long lngID in alngIDs)
				Assert.True(Convert.ToBoolean(m_sfFixture.Run("SELECT [fldTransactionSold] FROM [TRANSACTION] WHERE [fldTransactionID] = " + lngID)));
		}

		[Fact]
		public void CartonTally_ScannedLabels_AddUpOncePerCarton()
		{
			AppUser.Open<CartonTallyPageModel>();

			AppUser.Scan(StockFixture.Label(5301, 10m));
			AppUser.Scan(StockFixture.Label(5302, 12.5m));
			// 5302 is scanned a second time. The tally still reads 10 + 12.5 = 22.500 kg and a
			// count of 2, because a repeated label is not added again.
			AppUser.Scan(StockFixture.Label(5302, 12.5m));

			Shows("22.500");
			Assert.Contains("2", Texts(AppUser.Page));
			Assert.Contains("Lamb leg", Texts(AppUser.Page));
			AppUser.OnMain(() => ((IButtonController)Descendants(AppUser.Page).OfType<Button>().First(b => b.Text == "Clear")).SendClicked());
			// Clear resets the weight to 0.000.
			Shows("0.000");
		}
	}
}
