/*
 * Seeds a shared PCS and SMS database pair with one vehicle, one destination, a skip bin pallet,
 * one order on today's delivery and two freight orders for tomorrow. It then drives four delivery
 * screens against that data as an operator would. DeliveryFixture runs once for the "Deliveries"
 * collection, so every test sees the same rows plus whatever earlier tests wrote. Each test opens
 * a screen through AppUser, waits for its page model's lists to load, and feeds scans or control
 * changes on the main thread. Finally it checks both the page model and the rows the screen wrote.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Android.StandIn;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Deliveries;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// StartFixture's operator, vehicle 1 (TRK1, in PCS and SMS), destination Depot and today's skip
	/// bin 1; customer ACME's order SO7 for one carton of DLV1, picked and sold as carton 1, on today's
	/// delivery 1 of TRK1. Tomorrow ACME's order SO8 ships with Fast Freight (two carton labels) and
	/// SO9 with Slow Freight.
	/// </summary>
	public class DeliveryFixture : StartFixture, IAsyncLifetime
	{
		/// <summary>
		/// Two scan-log label IDs, created once per run. They are static so the freight validation
		/// test can scan exactly the labels inserted here for order 2 (SO8).
		/// </summary>
		public static readonly Guid[] Labels = { Guid.NewGuid(), Guid.NewGuid() };

		/// <summary>
		/// Hides StartFixture's InitializeAsync. Because the class lists IAsyncLifetime again,
		/// xUnit's interface call maps to this method. It must await the base first so the
		/// databases and operator exist before these inserts. The tests take the new rows' IDs in
		/// insert order: PALLET 1, TRANSACTION 1, SMS orders SO7 = 1, SO8 = 2, SO9 = 3, delivery 1.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();
			// Vehicle 1 goes into both databases with the same ID and plate, so a vehicle ID read
			// from either one matches the other.
			foreach (string strConnection in new[] { PcsConnection, SmsConnection })
				OrderFixture.Sql(strConnection, "INSERT INTO [Vehicle] ([VehicleID], [CarPlate], [VehicleInactive]) VALUES (1, 'TRK1', 0)");
			OrderFixture.Sql(PcsConnection, "INSERT INTO [DeliveryDestination] ([DeliveryDestinationID], [DeliveryDestinationName]) VALUES (1, 'Depot')");
			// The skip bin is a pallet dated now with quantity 0; the first test scans it as
			// pallet 1.
			OrderFixture.Sql(PcsConnection, "INSERT INTO [PALLET] ([fldPalletQuantity], [fldPalletDateTime], [fldPalletNote]) VALUES (0, @Today, 'Skip Bin')", ("@Today", DateTime.Now));
			OrderFixture.Sql(PcsConnection, "INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive]) VALUES ('DLV1', '931234500007', 'Beef brisket', 'D1', 1)");
			OrderFixture.Sql(PcsConnection, "INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('DLV1', '1')");
			// TRANSACTION 1 is one sold carton of DLV1 on order 1, which the order delivery
			// validation test later marks as validated.
			OrderFixture.Sql(PcsConnection, "INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionSold], [fldTransactionOrderID], [fldTransactionPieces]) VALUES ('DLV1', 1, 1, 1)");
			OrderFixture.Sql(SmsConnection, "INSERT INTO [Company] ([CompanyName], [CompanyCode]) VALUES ('ACME', 'AC')");
			OrderFixture.Sql(SmsConnection, "INSERT INTO [Product] ([ProductPLUCode], [ProductEANBarcode], [ProductDescription]) VALUES ('DLV1', '931234500007', 'Beef brisket')");
			// SO7 is order 1 of company 1, ACME, checked out today, so it falls on today's
			// delivery.
			OrderFixture.Sql(SmsConnection, "INSERT INTO [Orders] ([CompanyID], [OrderNo], [OrderCheckoutDate]) VALUES (1, 'SO7', @Today)", ("@Today", DateTime.Today));
			// The note's serial 1 matches the serial carried in the carton barcode the validation
			// test scans.
			OrderFixture.Sql(SmsConnection, "INSERT INTO [OrdersDetails] ([OrderDetailsID], [OrderID], [ProductID], [OrderItemQuantity], [OrderItemNote]) VALUES (1, 1, 1, 1, 'SERIAL NO: 1')");
			// Two statements in one call: delivery 1 for vehicle 1 today, then that delivery's
			// single detail row holding order 1 (SO7).
			OrderFixture.Sql(SmsConnection, "INSERT INTO [Delivery] ([VehicleID], [DeliveryDate], [DeliveryInactive]) VALUES (1, @Today, 0); INSERT INTO [DeliveryDetails] ([DeliveryID], [OrderID]) VALUES (1, 1)", ("@Today", DateTime.Today));
			OrderFixture.Sql(SmsConnection, "INSERT INTO [FreightCompany] ([FreightCompanyDescription], [FreightCompanyActive]) VALUES ('Fast Freight', 1), ('Slow Freight', 1)");
			// Freight company 1 is Fast Freight and 2 is Slow Freight. So SO8 (order 2) ships Fast
			// and SO9 (order 3) ships Slow, both tomorrow.
			OrderFixture.Sql(SmsConnection, "INSERT INTO [Orders] ([CompanyID], [OrderNo], [OrderCheckoutDate], [FreightCompanyID]) VALUES (1, 'SO8', @Tomorrow, 1), (1, 'SO9', @Tomorrow, 2)", ("@Tomorrow", DateTime.Today.AddDays(1)));
			// Each label logs one 1.5 kg carton of DLV1 against order 2 (SO8), giving Fast Freight
			// two cartons to validate.
			foreach (Guid gLabel in Labels)
				OrderFixture.Sql(PcsConnection, "INSERT INTO [xScanLog] ([ScanLogID], [ScanLogDate], [ProductCode], [ProductQty], [ProductWgt], [ScanLogMachine], [OrderID], [fldTransactionID]) VALUES (@Label, @Now, 'DLV1', 1, 1.5, 'M1', 2, -99)", ("@Label", gLabel), ("@Now", DateTime.Now));
		}
	}

	/// <summary>
	/// Shares one DeliveryFixture across the "Deliveries" collection. xUnit runs a collection's
	/// tests one at a time, so they never write these databases concurrently.
	/// </summary>
	[CollectionDefinition("Deliveries")]
	public class DeliveryCollection : ICollectionFixture<DeliveryFixture>
	{
	}

	/// <summary>
	/// The delivery jobs as the operator does them: screens pushed from the main container as the
	/// menu pushes them, labels scanned with the hardware scanner, the results read back from the
	/// PCS and SMS databases.
	/// </summary>
	[Collection("Deliveries")]
	public class DeliveryJobsTests
	{
		readonly DeliveryFixture m_dfFixture;

		/// <summary>
		/// xUnit builds a new instance per test, so the fixture's operator is logged in again
		/// before each one.
		/// </summary>
		public DeliveryJobsTests(DeliveryFixture dfFixture)
		{
			m_dfFixture = dfFixture;
			AppUser.Login(dfFixture);
		}

		[Fact]
		public void Delivery_ScannedSkipBin_GoesOnTheVehiclesDelivery()
		{
			DeliveryPageModel dpmDelivery = AppUser.Open<DeliveryPageModel>();
			// Both pickers fill asynchronously, so selecting before they load would select
			// nothing. With one vehicle and one destination seeded, index 0 is TRK1 and Depot.
			AppUser.WaitFor(() => dpmDelivery.VehicleList.Count > 0 && dpmDelivery.DestinationList.Count > 0);
			AppUser.OnMain(() =>
			{
				AppUser.Page.FindByName<Picker>("pkrSelectedVehicle").SelectedIndex = 0;
				AppUser.Page.FindByName<Picker>("pkrSelectedDestination").SelectedIndex = 0;
			});

			// Scans skip bin pallet 1 as a CODE128 barcode built by the app's own converter.
			AppUser.Scan(Converters.TempPalletBarcode("1"), "CODE128");
			AppUser.WaitFor(() => dpmDelivery.DeliveryPallets.Count == 1);

			Assert.Equal("TRK1", dpmDelivery.DeliveryPallets[0].VehicleName);
			// The delivery pallet row links pallet 1 to plate TRK1 and destination 1.
			Assert.Equal(1L, Convert.ToInt64(OrderFixture.Sql(m_dfFixture.PcsConnection, "SELECT [PalletID] FROM [DeliveryPallet] WHERE [VehicleName] = 'TRK1' AND [DeliveryDestinationID] = 1")));
		}

		[Fact]
		public void OrderDeliveryValidate_ScannedCarton_ValidatesTheOrderOnItsDelivery()
		{
			OrderDeliveryValidationPageModel dvpDeliveries = AppUser.Open<OrderDeliveryValidationPageModel>();
			// PopulateDeliveries runs only once a vehicle is selected. Its task is discarded, and
			// the next wait watches for its result instead.
			AppUser.WaitFor(() => dvpDeliveries.SelectedVehicle != null);
			AppUser.OnMain(() => _ = dvpDeliveries.PopulateDeliveries());
			AppUser.WaitFor(() => dvpDeliveries.Deliveries.Count == 1);
			dvpDeliveries.SelectedDelivery = dvpDeliveries.Deliveries[0];
			AppUser.OnMain(() => AppUser.Page.FindByName<Button>("btnSelect").SendClicked());
			// The validate page fills after navigation, so the wait checks the page type, its
			// binding context and that the single SO7 line has loaded.
			AppUser.WaitFor(() => AppUser.Page is OrderDeliveryValidatePage && AppUser.Page.BindingContext is OrderDeliveryValidatePageModel ovpLoaded && ovpLoaded.DeliveryValidatedList.Count == 1);
			OrderDeliveryValidatePageModel ovpValidate = Assert.IsType<OrderDeliveryValidatePageModel>(AppUser.Page.BindingContext);
			Assert.Equal("SO7", ovpValidate.SelectedOrderSerial.OrderNo);

			// GS1 element strings: 01 with GTIN 09312345000074, which is DLV1's EAN with a leading
			// zero and check digit; 3102 with 001500, a net weight of 15.00 kg; 21 with serial 1,
			// the serial in SO7's line note.
			AppUser.Scan("0109312345000074" + "3102001500" + "21" + "1");
			// Validating the only carton completes the delivery and clears the selected delivery.
			AppUser.WaitFor(() => ovpValidate.SelectedDelivery == null);

			Assert.Contains(AndroidDevice.AlertsShown, a => a.Contains("Delivery (1) has been completed!"));
			// TRANSACTION 1 now records delivery 1 and order 1 as where it was validated.
			Assert.Equal(1L, Convert.ToInt64(OrderFixture.Sql(m_dfFixture.PcsConnection, "SELECT [fldTransactionDeliveryValidatedDeliveryID] FROM [TRANSACTION] WHERE [fldTransactionID] = 1 AND [fldTransactionDeliveryValidatedOrderID] = 1")));
		}

		[Fact]
		public void DeliveryValidation_FreightCompanyPicked_TwoCartonsValidated()
		{
			DeliveryValidationPageModel dvpValidate = AppUser.Open<DeliveryValidationPageModel>();
			// The freight picker is the Picker inside the page's first SfComboBox. Once loaded, it
			// lists the two active freight companies.
			Picker pkrShipVia = (Picker)PageTests.Descendants(AppUser.Page).OfType<Syncfusion.XForms.ComboBox.SfComboBox>().First().Content;
			AppUser.WaitFor(() => pkrShipVia.ItemsSource?.Count == 2);
			AppUser.OnMain(() => pkrShipVia.SelectedIndex = pkrShipVia.ItemsSource.IndexOf("Fast Freight"));

			AppUser.Scan(DeliveryFixture.Labels[0].ToString(), "CODE128");
			// The wait includes IsBusy, so the second label is not scanned while the first is
			// still being handled.
			AppUser.WaitFor(() => dvpValidate.Scans.Count == 1 && !dvpValidate.IsBusy);
			AppUser.Scan(DeliveryFixture.Labels[1].ToString(), "CODE128");
			// Both labels belong to SO8, so they land on the same single row, which then counts 2
			// scanned.
			AppUser.WaitFor(() => dvpValidate.Scans.FirstOrDefault()?.Scanned == 2 && !dvpValidate.IsBusy);

			Assert.Empty(AndroidDevice.AlertsShown);
			Assert.Equal(2, dvpValidate.Scans[0].Cartons);
			// Both xScanLog rows of order 2 are now flagged validated: 1 + 1 = 2.
			Assert.Equal(2, Convert.ToInt32(OrderFixture.Sql(m_dfFixture.PcsConnection, "SELECT SUM([ScanLogValidated]) FROM [xScanLog] WHERE [OrderID] = 2")));
		}

		[Fact]
		public void DeliveryFreight_DatePickedFilteredAndTapped_OpensDeliveryValidation()
		{
			DeliveryFrieghtPageModel dfpFreight = AppUser.Open<DeliveryFrieghtPageModel>();
			// Tomorrow is the checkout date of SO8 and SO9, so the list fills with those two. The
			// search text "slow" then leaves only SO9.
			AppUser.OnMain(() => AppUser.Page.FindByName<DatePicker>("dpDeliveryDate").Date = DateTime.Today.AddDays(1));
			AppUser.WaitFor(() => dfpFreight.FrieghtOrders.Count == 2);
			AppUser.OnMain(() => AppUser.Page.FindByName<SearchBar>("sbFrieght").Text = "slow");
			AppUser.WaitFor(() => dfpFreight.FrieghtOrders.Count == 1);

			// Tapping the row selects that freight entry, and Select opens the validation screen
			// for it.
			ReceivingJobsTests.TapRow(PageTests.Descendants(AppUser.Page).OfType<Syncfusion.ListView.XForms.SfListView>().First(), dfpFreight.FrieghtOrders[0]);
			ReceivingJobsTests.Tap("Select");
			AppUser.WaitFor(() => AppUser.Page is DeliveryValidationPage);
			AppUser.Loaded();

			Assert.IsType<DeliveryValidationPage>(AppUser.Page);
			Assert.Equal("Slow Freight", dfpFreight.SelectedFrieght.FreightCompanyDescription);
			// The selected entry carries SO9's order ID 3 and hands Slow Freight to the new page,
			// whose picker shows it as selected.
			Assert.Equal(new[] { 3L }, dfpFreight.SelectedFrieght.Orders);
			Assert.Equal(new object[] { "Slow Freight" }, ((DeliveryValidationPageModel)AppUser.Page.BindingContext).SelectedFreightCompany);
			Assert.Equal("Slow Freight", ((Picker)PageTests.Descendants(AppUser.Page).OfType<Syncfusion.XForms.ComboBox.SfComboBox>().First().Content).SelectedItem);
		}
	}
}
