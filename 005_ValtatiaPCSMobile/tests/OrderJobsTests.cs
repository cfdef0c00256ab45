/*
 * Seeds a shared PCS and SMS pair with three products, customer ACME, picking locations and carton
 * count mode. It then drives the order screens: picking by customer and by product, removing a
 * picked pallet, creating orders, picking without an order, credit adjustments, label queries and
 * signing. OrderFixture.NewOrder adds a fresh two-carton PICK1 order, and Carton builds the GS1
 * carton barcodes fed in as hardware scans. All tests in the "Orders" collection share one
 * fixture, so earlier orders remain. Checks therefore narrow by order ID or checkout date, or
 * first mark every order inactive. PickCartons holds the scan-and-check steps two picking tests
 * share.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Android.StandIn;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// StartFixture's operator, two traceable products PICK1 and PICK2 (PCS and SMS), PICK3 (PCS
	/// only), customer ACME, the picking locations and the carton count mode.
	/// </summary>
	public class OrderFixture : StartFixture, IAsyncLifetime
	{
		/// <summary>
		/// Hides the base InitializeAsync. Listing IAsyncLifetime again makes xUnit call this one,
		/// which awaits StartFixture's setup before its own inserts.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();
			// PICK3 exists only in PCS, with no ProductAdditional row and no SMS product. The
			// adjustment test scans it to raise the missing-product alert.
			Sql(PcsConnection, "INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive], [fldProductFrozen], [fldProductValue]) VALUES ('PICK1', '931234500001', 'Beef rump', 'P1', 1, 0, 10), ('PICK2', '931234500002', 'Lamb leg', 'P2', 1, 0, 12), ('PICK3', '931234500003', 'Veal shank', 'P3', 1, 0, 9)");
			Sql(PcsConnection, "INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('PICK1', '1'), ('PICK2', '1')");
			Sql(PcsConnection, "INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue]) VALUES ('CartonCountMode', 'CARTON')");
			Sql(SmsConnection, "INSERT INTO [ProductLocation] ([ProductLocationDescription], [ProductLocationActive]) VALUES ('ALL', 1)");
			Sql(SmsConnection, "INSERT INTO [OrdersLocation] ([OrdersLocationDescription], [OrdersLocationActive]) VALUES ('ALL', 1)");
			Sql(SmsConnection, "INSERT INTO [Company] ([CompanyName], [CompanyCode]) VALUES ('ACME', 'AC')");
			// In SMS, PICK1 becomes product 1 and PICK2 product 2; the tests use ProductID 1 for
			// PICK1 on new order lines.
			Sql(SmsConnection, "INSERT INTO [Product] ([ProductPLUCode], [ProductEANBarcode], [ProductDescription], [ProductPrice], [ProductTypeOrder], [ProductInactive]) VALUES ('PICK1', '931234500001', 'Beef rump', 10, 1, 0), ('PICK2', '931234500002', 'Lamb leg', 12, 1, 0)");
		}

		/// <summary>A new order of ACME for two cartons of PICK1, checked out today; its ID.</summary>
		public int NewOrder()
		{
			// Every call inserts another order numbered SO1, so tests tell orders apart by the
			// returned ID, not the number. SCOPE_IDENTITY returns a decimal value, hence the
			// conversion.
			int intOrderID = Convert.ToInt32(Sql(SmsConnection, "INSERT INTO [Orders] ([CompanyID], [OrderNo], [OrderCheckoutDate]) VALUES (1, 'SO1', @Today); SELECT SCOPE_IDENTITY();", ("@Today", DateTime.Today)));
			// The order's ID doubles as its single line's OrderDetailsID, keeping line IDs unique
			// across calls. The line is product 1 (PICK1), 2 cartons ordered, none yet picked or
			// weighed.
			Sql(SmsConnection, "INSERT INTO [OrdersDetails] ([OrderDetailsID], [OrderID], [ProductID], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemQuantity], [OrderItemWeight], [ProductPick], [OrderItemWeightBased]) VALUES (@ID, @ID, 1, 'CTN', 10, 2, 0, 0, 0, 0)", ("@ID", intOrderID));
			return intOrderID;
		}

	}

	/// <summary>
	/// Shares one OrderFixture across the "Orders" collection, whose tests xUnit runs one at a
	/// time.
	/// </summary>
	[CollectionDefinition("Orders")]
	public class OrderCollection : ICollectionFixture<OrderFixture>
	{
	}

	/// <summary>
	/// The order jobs as the operator does them: screens pushed from the main container as the menu
	/// pushes them, cartons scanned with the hardware scanner, the results read back from the SMS and
	/// PCS databases.
	/// </summary>
	[Collection("Orders")]
	public class OrderJobsTests
	{
		readonly OrderFixture m_ofFixture;

		public OrderJobsTests(OrderFixture ofFixture)
		{
			m_ofFixture = ofFixture;
			// A new instance is built per test, so the operator logs in again each time.
			AppUser.Login(ofFixture);
		}

		/// <summary>
		/// Builds a GS1 carton barcode: AI 01 with the 14-digit GTIN, a weight element defaulting
		/// to 3102001500 (15.00 kg), then AI 21 with the serial. For example,
		/// Carton("09312345000017", "5001") gives "01093123450000173102001500215001".
		/// </summary>
		static string Carton(string strGtin, string strSerial, string strWeight = "3102001500") => "01" + strGtin + strWeight + "21" + strSerial;

		[Fact]
		public void PickOrderByCustomer_CountsScannedCartons_RefusesOtherProduct()
		{
			int intOrderID = m_ofFixture.NewOrder();
			PickOrderByCustomerPageModel pcmOrders = AppUser.Open<PickOrderByCustomerPageModel>();
			// The order list loads asynchronously; a scan before it loads would find no order to
			// match.
			AppUser.WaitFor(() => pcmOrders.OrderList?.Count > 0 && !pcmOrders.IsBusy);
			// Scanning the order ID as CODE128 opens that order on the picking page.
			AppUser.Scan(intOrderID.ToString(), "CODE128");
			AppUser.WaitFor(() => AppUser.Page is OrderPickingPage);
			OrderPickingPageModel opmPick = Assert.IsType<OrderPickingPageModel>(AppUser.Page.BindingContext);
			// Serial prefix "50" gives cartons 5001 and 5002.
			PickCartons(opmPick, intOrderID, "50");

			// GTIN 09312345000024 is PICK2, which the order does not contain, so the scan is
			// refused with an alert.
			AppUser.Scan(Carton("09312345000024", "6001"));
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);
			Assert.Contains("Alert: The Product (PICK2) could not be found in the Order!", AndroidDevice.AlertsShown);

			// The queued yes answers the confirmation Complete raises. The order then returns to
			// the customer list and is inactive in SMS.
			AndroidDevice.AlertAnswers.Enqueue(true);
			AppUser.OnMain(() => AppUser.Page.ToolbarItems.First(t => t.Text == "Complete").Command.Execute(null));
			AppUser.WaitFor(() => AppUser.Page is PickOrderByCustomerPage);
			Assert.Equal(true, OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT [OrderInactive] FROM [Orders] WHERE [OrderID] = @ID", ("@ID", intOrderID)));
		}

		[Fact]
		public void PickedPallet_Removed_LineQuantityAndNoteTakenBack()
		{
			int intOrderID = m_ofFixture.NewOrder();
			// A completed pallet with two cartons, 2 × 15 = 30 kg, as if already picked onto the
			// order.
			long lngPallet = Convert.ToInt64(OrderFixture.Sql(m_ofFixture.PcsConnection, "INSERT INTO [PALLET] ([fldPalletQuantity], [fldPalletWeight], [fldPalletCompleted]) VALUES (2, 30, 1); SELECT SCOPE_IDENTITY();"));
			for (int i = 0; i < 2; i++)
			{
				long lngCarton = Convert.ToInt64(OrderFixture.Sql(m_ofFixture.PcsConnection, "INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionNetWeight], [fldTransactionSold], [fldTransactionPieces], [fldTransactionOrderID]) VALUES ('PICK1', 15, 1, 1, @ID); SELECT SCOPE_IDENTITY();", ("@ID", intOrderID)));
				OrderFixture.Sql(m_ofFixture.PcsConnection, "INSERT INTO [PalletDetails] ([fldPalletCartonSold], [fldTransactionID], [fldPalletID]) VALUES (1, @Carton, @Pallet)", ("@Carton", lngCarton), ("@Pallet", lngPallet));
			}
			// The line shows 2 of 3 picked, 30 kg, and a PALLET NO note naming the pallet.
			// Ordering 3 keeps the line short, so it stays in the picking list, which the wait
			// below expects to hold one line.
			OrderFixture.Sql(m_ofFixture.SmsConnection, "UPDATE [OrdersDetails] SET [ItemQuantity] = 3, [OrderItemQuantity] = 2, [OrderItemWeight] = 30, [OrderItemNote] = @Note WHERE [OrderID] = @ID", ("@Note", "PALLET NO: " + lngPallet), ("@ID", intOrderID));
			OrderFixture.Sql(m_ofFixture.SmsConnection, "UPDATE [Orders] SET [OrderPalletCount] = 1 WHERE [OrderID] = @ID", ("@ID", intOrderID));
			PickOrderByCustomerPageModel pcmOrders = AppUser.Open<PickOrderByCustomerPageModel>();
			AppUser.WaitFor(() => pcmOrders.OrderList?.Count > 0 && !pcmOrders.IsBusy);
			AppUser.Scan(intOrderID.ToString(), "CODE128");
			AppUser.WaitFor(() => AppUser.Page is OrderPickingPage);
			OrderPickingPageModel opmPick = Assert.IsType<OrderPickingPageModel>(AppUser.Page.BindingContext);
			AppUser.WaitFor(() => opmPick.OrderDetailList?.Count == 1 && !opmPick.IsBusy);

			AndroidDevice.AlertAnswers.Enqueue(true);
			// Removal asks for confirmation, answered by the queued yes. It takes the pallet's
			// cartons back off the line: quantity 2 becomes 0 and the PALLET NO note goes.
			AppUser.OnMain(() => opmPick.RemovePalletAsync(lngPallet.ToString()));
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Any(a => a.Contains("Successfully Removed")) && !opmPick.IsBusy);

			Assert.Equal(0m, Convert.ToDecimal(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT [OrderItemQuantity] FROM [OrdersDetails] WHERE [OrderID] = @ID", ("@ID", intOrderID))));
			Assert.DoesNotContain("PALLET NO", Convert.ToString(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT [OrderItemNote] FROM [OrdersDetails] WHERE [OrderID] = @ID", ("@ID", intOrderID))));
		}

		[Fact]
		public void PickOrderByProduct_TappedProductOpensItsOrders()
		{
			// Every existing order is made inactive first, so the product's order list holds only
			// the new one and PickCartons finds exactly one line.
			OrderFixture.Sql(m_ofFixture.SmsConnection, "UPDATE [Orders] SET [OrderInactive] = 1");
			int intOrderID = m_ofFixture.NewOrder();
			AppUser.Open<Views.Order_Picking.PickOrderByProductPageModel>();
			var lvProducts = (Syncfusion.ListView.XForms.SfListView)AppUser.Page.FindByName("lvProducts");
			AppUser.WaitFor(() => lvProducts.ItemsSource is System.Collections.IList lstProducts && lstProducts.Count > 0);
			// The list's ItemsSource is a List of Product, from which the PICK1 row is tapped.
			ReceivingJobsTests.TapRow(lvProducts, ((System.Collections.Generic.List<Databases.Models.Product>)lvProducts.ItemsSource).Single(p => p.ProductCode == "PICK1"));
			AppUser.WaitFor(() => AppUser.Page is OrderPickingPage);
			// Serial prefix "70" keeps these cartons' serials apart from the other picking test's
			// 5001 and 5002.
			PickCartons(Assert.IsType<OrderPickingPageModel>(AppUser.Page.BindingContext), intOrderID, "70");
		}

		[Fact]
		public void CreateOrder_ForCustomer_TwoScannedLinesSaved()
		{
			// Opens the customer list in create mode. Without that argument, the same page leads
			// to picking without an order, as the later tests use it.
			var cpmCustomers = AppUser.Open<CreateOrderCustomersPageModel>(BasePageModel.CreateOrder.Create);
			var lvCustomers = (Syncfusion.ListView.XForms.SfListView)AppUser.Page.FindByName("lstCustomers");
			ReceivingJobsTests.TapRow(lvCustomers, cpmCustomers.CustomerList.Single(c => c.CompanyName == "ACME"));
			// A checkout three days out separates this order from those NewOrder dates today.
			AppUser.OnMain(() => ((DatePicker)AppUser.Page.FindByName("datePickerCheckout")).Date = DateTime.Today.AddDays(3));
			ReceivingJobsTests.Tap("Ok");
			AppUser.WaitFor(() => AppUser.Page is CreateOrderPage && !((BasePageModel)AppUser.Page.BindingContext).IsBusy);
			var copOrder = Assert.IsType<CreateOrderPageModel>(AppUser.Page.BindingContext);
			// One PICK1 carton and then one PICK2 carton, each adding its own line.
			AppUser.Scan(Carton("09312345000017", "8001"));
			AppUser.WaitFor(() => copOrder.OrderDetailList.Count == 1 && !copOrder.IsBusy);
			AppUser.Scan(Carton("09312345000024", "8002"));
			AppUser.WaitFor(() => copOrder.OrderDetailList.Count == 2 && !copOrder.IsBusy);

			// Two queued answers, yes then no, for the two prompts Save raises in turn; afterwards
			// the page is back at the main container's root.
			AndroidDevice.AlertAnswers.Enqueue(true);
			AndroidDevice.AlertAnswers.Enqueue(false);
			ReceivingJobsTests.Tap("Save");
			AppUser.WaitFor(() => AppUser.Page == AppUser.Main.RootPage);
			// The order saves in the background: ACME's order for that day with both lines.
			Func<int> fnLines = () => Convert.ToInt32(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT COUNT(*) FROM [OrdersDetails] INNER JOIN [Orders] ON [Orders].[OrderID] = [OrdersDetails].[OrderID] WHERE [CompanyID] = 1 AND [OrderCheckoutDate] >= @Today", ("@Today", DateTime.Today.AddDays(3))));
			// The save finishes after navigation, so the count is polled until both lines exist.
			AppUser.WaitFor(() => fnLines() == 2);
			Assert.Equal(2, fnLines());
		}

		[Fact]
		public void PickWithoutOrder_TwoCartons_LineWeighsWhatTheCartonsWeigh()
		{
			var cpmCustomers = AppUser.Open<CreateOrderCustomersPageModel>();
			ReceivingJobsTests.TapRow((Syncfusion.ListView.XForms.SfListView)AppUser.Page.FindByName("lstCustomers"), cpmCustomers.CustomerList.Single(c => c.CompanyName == "ACME"));
			ReceivingJobsTests.Tap("Ok");
			AppUser.WaitFor(() => AppUser.Page is OrderPickingPage);
			var opmPick = Assert.IsType<OrderPickingPageModel>(AppUser.Page.BindingContext);
			// Sums one column over the new order's lines, giving 0 while no line exists yet; the
			// column name comes only from the constants passed below.
			Func<string, decimal> fnLine = strColumn => Convert.ToDecimal(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT ISNULL(SUM([" + strColumn + "]), 0) FROM [OrdersDetails] WHERE [OrderID] = @ID", ("@ID", opmPick.SelectedOrder.OrderID)));

			// AI 3103 carries three decimals: 001234 is 1.234 kg and, on the next carton, 003100
			// is 3.100 kg.
			AppUser.Scan(Carton("09312345000017", "7001", "3103001234"));
			AppUser.WaitFor(() => fnLine("OrderItemQuantity") == 1 && !opmPick.IsBusy);
			AppUser.Scan(Carton("09312345000017", "7002", "3103003100"));
			// Each scan writes the line in SMS at once, so the quantity is read there: 1, then 2.
			AppUser.WaitFor(() => fnLine("OrderItemQuantity") == 2 && !opmPick.IsBusy);

			// The line weight is the sum of the two carton weights: 1.234 + 3.100 = 4.334 kg.
			Assert.Equal(4.334m, fnLine("OrderItemWeight"));
		}

		[Fact]
		public void PickWithoutOrder_OkTappedAgainWhileTheOrderOpens_OneOrderMade()
		{
			var cpmCustomers = AppUser.Open<CreateOrderCustomersPageModel>();
			ReceivingJobsTests.TapRow((Syncfusion.ListView.XForms.SfListView)AppUser.Page.FindByName("lstCustomers"), cpmCustomers.CustomerList.Single(c => c.CompanyName == "ACME"));
			// A checkout five days out marks this order for the count at the end.
			AppUser.OnMain(() => ((DatePicker)AppUser.Page.FindByName("datePickerCheckout")).Date = DateTime.Today.AddDays(5));
			ReceivingJobsTests.Tap("Ok");
			// The operator taps Ok again as soon as the screen takes taps while the order opens.
			AppUser.WaitFor(() => AppUser.Page is OrderPickingPage || (cpmCustomers.OkCommand.CanExecute(null) && !cpmCustomers.IsBusy));
			if (!(AppUser.Page is OrderPickingPage))
				ReceivingJobsTests.Tap("Ok");
			AppUser.WaitFor(() => AppUser.Page is OrderPickingPage && !((BasePageModel)AppUser.Page.BindingContext).IsBusy);
			// Waits out a timeout of 2 with a condition that never holds, giving a possible second
			// order time to be written before the count.
			AppUser.WaitFor(() => false, 2);

			// Exactly one order of ACME exists from five days out onward.
			Assert.Equal(1, Convert.ToInt32(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT COUNT(*) FROM [Orders] WHERE [CompanyID] = 1 AND [OrderCheckoutDate] >= @Day", ("@Day", DateTime.Today.AddDays(5)))));
		}

		[Fact]
		public void OrderAdjustment_CreditsTwoProducts_AlertsOnProductSmsLacks()
		{
			int intOrderID = m_ofFixture.NewOrder();
			// Marks the line as picked with 2 cartons, so the fulfilled order has something to
			// credit.
			OrderFixture.Sql(m_ofFixture.SmsConnection, "UPDATE [OrdersDetails] SET [OrderItemQuantity] = 2, [ProductPick] = 1 WHERE [OrderID] = @ID", ("@ID", intOrderID));
			AppUser.Open<Views.Order_Picking.FulfilledOrdersPageModel>();
			AppUser.Scan(intOrderID.ToString(), "CODE128");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is Views.Order_Picking.OrderAdjustmentPageModel oamOpen && oamOpen.OrderDetailList?.Count == 1 && !oamOpen.IsBusy);
			var oamAdjust = Assert.IsType<Views.Order_Picking.OrderAdjustmentPageModel>(AppUser.Page.BindingContext);
			// Switches the adjustment screen to CREDIT through its radio button.
			AppUser.OnMain(() => PageTests.Descendants(AppUser.Page).OfType<RadioButton>().Single(r => (string)r.Content == "CREDIT").IsChecked = true);

			// Each scan prompts for a quantity; the queued "2" credits two PICK1 units, stored as
			// -2.
			AndroidDevice.AlertAnswers.Enqueue("2");
			AppUser.Scan(Carton("09312345000017", "9001"));
			AppUser.WaitFor(() => oamAdjust.CreditDetailList?.Count == 1 && !oamAdjust.IsBusy);
			AndroidDevice.AlertAnswers.Enqueue("1");
			// PICK3 is missing from SMS, so this scan raises the alert below and adds no credit
			// line; the list reaches 2 only after PICK2.
			AppUser.Scan(Carton("09312345000036", "9003"));
			const string strAlert = "Alert: Product (PICK3) does not exist in SMS, Please check data!";
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Contains(strAlert) && !oamAdjust.IsBusy);
			Assert.Contains(strAlert, AndroidDevice.AlertsShown);
			AndroidDevice.AlertAnswers.Enqueue("1");
			AppUser.Scan(Carton("09312345000024", "9002"));
			// New credit lines go first in the list: after PICK2, entry 0 is its -1, and the grid
			// total is -2 + -1 = -3.
			AppUser.WaitFor(() => oamAdjust.CreditDetailList?.Count == 2 && oamAdjust.CreditDetailList[0].OrderItemQuantity == -1);
			Assert.Contains("Total Qty:-3", StockJobsTests.Texts(AppUser.Page.FindByName<View>("dgCredits")));

			// Reversed, the list reads PICK1 then PICK2, whose SMS lines hold -2 and -1.
			Assert.Equal(new[] { -2, -1 }, oamAdjust.CreditDetailList.Reverse().Select(d => Convert.ToInt32(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT [OrderItemQuantity] FROM [OrdersDetails] WHERE [OrderID] = @ID AND [ProductID] = @Product", ("@ID", d.OrderID), ("@Product", d.ProductID)))));

			// The PICK1 credit double-tapped and changed from 2 to 1: one credited unit leaves stock again.
			Func<int> fnStock = () => Convert.ToInt32(OrderFixture.Sql(m_ofFixture.PcsConnection, "SELECT SUM(ISNULL(t.[StockQty], t.[fldTransactionPieces])) FROM [TRANSACTION] t INNER JOIN [TransactionAdditional] ta ON ta.[fldTransactionID] = t.[fldTransactionID] WHERE t.[fldProductCode] = 'PICK1' AND t.[fldTransactionSold] = 0 AND ta.[fldPalletLocationID] = 0"));
			// Stock baseline: unsold PICK1 transactions at pallet location 0, counting StockQty
			// where set and pieces otherwise.
			int intStock = fnStock();
			var odPick1 = oamAdjust.CreditDetailList.Single(d => d.ProductCode == "PICK1");
			AndroidDevice.AlertAnswers.Enqueue("1");
			AppUser.OnMain(() =>
			{
				// Finds the grid view bound to the PICK1 credit that carries a double-tap
				// recognizer, then fires it; the queued "1" is the new quantity.
				View vwCell = PageTests.Descendants(AppUser.Page.FindByName<View>("dgCredits")).OfType<View>().First(v => v.BindingContext == odPick1 && v.GestureRecognizers.OfType<TapGestureRecognizer>().Any(g => g.NumberOfTapsRequired == 2));
				vwCell.GestureRecognizers.OfType<TapGestureRecognizer>().First(g => g.NumberOfTapsRequired == 2).SendTapped(vwCell);
			});
			AppUser.WaitFor(() => odPick1.OrderItemQuantity == -1 && !oamAdjust.IsBusy);
			// Going from 2 credited to 1 takes one unit back out of stock, so the total ends one
			// below the baseline.
			Assert.Equal(intStock - 1, fnStock());
		}

		[Fact]
		public void CustomerLabelQuery_OneLabelOfThreeScanned()
		{
			int intOrderID = m_ofFixture.NewOrder();
			// Three labels logged on the new order, each one 1.5 kg carton of PICK1.
			Guid[] agLabels = { Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid() };
			foreach (Guid gLabel in agLabels)
				OrderFixture.Sql(m_ofFixture.PcsConnection, "INSERT INTO [xScanLog] ([ScanLogID], [ScanLogDate], [ProductCode], [ProductQty], [ProductWgt], [ScanLogMachine], [OrderID], [fldTransactionID]) VALUES (@Label, @Now, 'PICK1', 1, 1.5, 'M1', @ID, -99)", ("@Label", gLabel), ("@Now", DateTime.Now), ("@ID", intOrderID));
			var clqQuery = AppUser.Open<Views.Data_View.CustomerLabelQueryPageModel>();

			// Scanning the second label fills in its order's ID and reports it as 1 of the order's
			// 3 cartons.
			AppUser.Scan(agLabels[1].ToString(), "CODE128");
			AppUser.WaitFor(() => clqQuery.OrderID == intOrderID.ToString() && !clqQuery.IsBusy);

			Assert.Equal("1 of 3", clqQuery.CartonsOutOf);
		}

		[Fact]
		public void SignOrder_SubmitTapped_SubmitsOnlyOnceSigned()
		{
			// Opens the sign page with argument 1.
			AppUser.Open<Views.Order_Picking.SignOrderPageModel>(1);
			ReceivingJobsTests.Tap("Submit");
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);
			// Submitting with an empty pad gives exactly one alert, an error.
			Assert.StartsWith("Error:", Assert.Single(AndroidDevice.AlertsShown));

			var spPad = AppUser.Page.FindByName<Syncfusion.XForms.SignaturePad.SfSignaturePad>("spSignature");
			// Draws a stroke through the pad's first gesture recognizer, a pan: started, a move of
			// 40 by 10, then completed.
			var pgrPan = (PanGestureRecognizer)spPad.GestureRecognizers[0];
			AppUser.OnMain(() => { pgrPan.SendPanStarted(spPad, 1); pgrPan.SendPan(spPad, 40, 10, 1); pgrPan.SendPanCompleted(spPad, 1); });
			ReceivingJobsTests.Tap("Submit");
			// Once the pad holds a stroke, Submit succeeds.
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Contains("Alert: Submitted!"));
			Assert.Contains("Alert: Submitted!", AndroidDevice.AlertsShown);
		}

		/// <summary>
		/// Scans two cartons of PICK1 onto the open order: each counts on its line, the picked line
		/// leaves the list (picked lines hidden) and both cartons are sold on the order.
		/// </summary>
		void PickCartons(OrderPickingPageModel opmPick, int intOrderID, string strSerial)
		{
			// The open order must show its single PICK1 line before any carton is scanned.
			AppUser.WaitFor(() => opmPick.OrderDetailList?.Count == 1);
			AppUser.Scan(Carton("09312345000017", strSerial + "01"));
			// The first carton counts 1 on the line, which stays listed.
			AppUser.WaitFor(() => opmPick.OrderDetailList?.FirstOrDefault()?.OrderItemQuantity == 1);
			Assert.Equal(1m, opmPick.OrderDetailList[0].OrderItemQuantity);
			AppUser.Scan(Carton("09312345000017", strSerial + "02"));
			// The second carton completes the 2-carton line, which then leaves the list.
			AppUser.WaitFor(() => opmPick.OrderDetailList?.Count == 0);
			// SMS holds the picked quantity 2 on the order's line.
			Assert.Equal(2, Convert.ToInt32(OrderFixture.Sql(m_ofFixture.SmsConnection, "SELECT [OrderItemQuantity] FROM [OrdersDetails] WHERE [OrderID] = @ID", ("@ID", intOrderID))));
			// PCS holds both cartons as sold to ACME on the order.
			Assert.Equal(2, Convert.ToInt32(OrderFixture.Sql(m_ofFixture.PcsConnection, "SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldTransactionSold] = 1 AND [fldTransactionCustomer] = 'ACME' AND [fldTransactionOrderID] = @ID", ("@ID", intOrderID))));
		}
	}
}
