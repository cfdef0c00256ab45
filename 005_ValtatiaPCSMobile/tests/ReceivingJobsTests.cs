/*
 * Drives supplier barcode association, purchase order receiving, order creation from a template,
 * and the receiving line details page against a shared ReceivingFixture. The fixture adds two
 * suppliers, products RCV1 and RCV2, and two open purchase orders (PO100 and PO101). It also adds
 * an expiry offset of 10 days and the ACME "Weekly" template. Every test logs in through the
 * constructor and opens its page model. It then works the UI through Find, Tap and TapRow, which
 * look only at logical children. It checks the page models and SQL rows afterwards.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Android.StandIn;
using Syncfusion.SfDataGrid.XForms;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Orders;
using Xamarin.Forms;
using Xunit;
using SqlClient = System.Data.SqlClient;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// StartFixture's databases with a supplier, its order template, a purchase order with two
	/// lines and the products they name.
	/// </summary>
	public class ReceivingFixture : StartFixture, IAsyncLifetime
	{
		/// <summary>
		/// Because the class lists IAsyncLifetime again, the interface's InitializeAsync maps to
		/// this new method. It first runs the base setup and then adds this file's rows.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();
			Scalar("INSERT INTO [Supplier] ([fldSupplierName], [fldSupplierCode], [fldSupplierActive]) VALUES ('Acme Meats', 'ACME', 1), ('Best Foods', 'BEST', 1)");
			// RCV1 is traceable and is received by GS1 carton label. RCV2 is non-traceable and is
			// received by its 13-digit EAN with a typed quantity.
			Scalar("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive]) VALUES ('RCV1', '931555000001', 'Beef brisket', 'R1', 1), ('RCV2', '9315550000020', 'Spice pack', 'R2', 1); INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('RCV1', '1'), ('RCV2', '0')");
			// The offset of 10 days is what the test expects as RCV2's expiry: today plus 10.
			Scalar("INSERT INTO [TRANSACTIONSTATE] ([fldTransactionStateDescription], [fldTransactionStateActive]) VALUES ('Stock', 1); INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue]) VALUES ('ReceiveExpDateOffset', '10')");
			// PO100 orders 2 cartons of RCV1 and 5 units of RCV2. PO101 orders only RCV2.
			Scalar("INSERT INTO [Order] ([OrderID], [SupplierCode], [OrderNumber], [OrderDate], [OrderRequiredDate], [OrderIsCompleted], [OrderIsInactive]) VALUES ('6F9619FF-8B86-D011-B42D-00C04FC964FF', 'BEST', 'PO100', GETDATE(), GETDATE(), 0, 0); "
				+ "INSERT INTO [OrderDetail] ([OrderID], [ProductCode], [OrderDetailsQTY], [OrderDetailsItemType], [OrderDetailsItemWeightBase], [OrderDetailComplete], [OrderDetailDate]) VALUES ('6F9619FF-8B86-D011-B42D-00C04FC964FF', 'RCV1', 2, 'Carton', 0, 0, GETDATE()), ('6F9619FF-8B86-D011-B42D-00C04FC964FF', 'RCV2', 5, 'Unit', 0, 0, GETDATE())");
			Scalar("INSERT INTO [Order] ([OrderID], [SupplierCode], [OrderNumber], [OrderDate], [OrderRequiredDate], [OrderIsCompleted], [OrderIsInactive]) VALUES ('7F9619FF-8B86-D011-B42D-00C04FC964FF', 'BEST', 'PO101', GETDATE(), GETDATE(), 0, 0); "
				+ "INSERT INTO [OrderDetail] ([OrderID], [ProductCode], [OrderDetailsQTY], [OrderDetailsItemType], [OrderDetailsItemWeightBase], [OrderDetailComplete], [OrderDetailDate]) VALUES ('7F9619FF-8B86-D011-B42D-00C04FC964FF', 'RCV2', 5, 'Unit', 0, 0, GETDATE())");
			// ACME's "Weekly" template holds BEEF1 at 10 and TPL2 at 4. Together these make the 14
			// that the template test expects on the uploaded order.
			Scalar("INSERT INTO [OrderTemplate] ([OrderTemplateID], [OrderTemplateSupplierCode], [OrderTemplateProductCode], [OrderTemplateQtyWgt], [OrderTemplateItemWeightBase], [OrderTemplateDisplayOrder], [OrderTemplateName], [OrderTemplateUnitPrice], [OrderTemplateEstUnit], [OrderTemplateNote], [OrderTemplateItemType]) VALUES (NEWID(), 'ACME', 'BEEF1', 10, 0, 1, 'Weekly', 5.5, 1, '', 'Carton'), (NEWID(), 'ACME', 'TPL2', 4, 0, 2, 'Weekly', 7, 1, '', 'Carton'); INSERT INTO [PRODUCT] ([fldProductCode], [fldProductDescription], [fldProductActive]) VALUES ('TPL2', 'Lamb leg', 1)");
		}

		/// <summary>
		/// Runs plain SQL on the PCS connection, for the tests' assertions.
		/// </summary>
		public object Scalar(string strSql) => Sql(PcsConnection, strSql);
	}

	[CollectionDefinition("Receiving")]
	public class ReceivingCollection : ICollectionFixture<ReceivingFixture>
	{
	}

	/// <summary>The receiving and purchase order jobs, as an operator does them from the main menu.</summary>
	[Collection("Receiving")]
	public class ReceivingJobsTests
	{
		readonly ReceivingFixture m_rfFixture;

		public ReceivingJobsTests(ReceivingFixture rfFixture)
		{
			m_rfFixture = rfFixture;
			// xUnit builds a new instance for every test, so each test logs in here first.
			AppUser.Login(rfFixture);
		}

		/// <summary>The first view of the page on top that is a T and matches.</summary>
		static T Find<T>(Func<T, bool> fnMatch, Element elParent = null) where T : Element
		{
			// Walks logical children depth-first, starting from the top page when no parent is
			// given. A matching element is returned without looking below it. A non-matching one
			// is searched into, and null comes back when nothing matches.
			foreach (Element elChild in ((IElementController)(elParent ?? AppUser.Page)).LogicalChildren)
			{
				T tFound = elChild is T tChild && fnMatch(tChild) ? tChild : Find(fnMatch, elChild);
				if (tFound != null)
					return tFound;
			}
			return null;
		}

		internal static void Tap(string strButton, Func<Button, bool> fnMatch = null)
		{
			// Waits for the page to be loaded before searching, so a button from a page that is
			// still building is not missed.
			AppUser.Loaded();
			// The optional filter tells apart buttons with the same text, such as the several "OK"
			// buttons matched by their command.
			Button butButton = Find<Button>(b => b.Text == strButton && (fnMatch == null || fnMatch(b)));
			Assert.NotNull(butButton);
			AppUser.OnMain(butButton.SendClicked);
			AndroidDevice.DrainMainThread();
		}

		/// <summary>Taps a list's or grid's row, as a finger on the row's view.</summary>
		internal static void TapRow(View vwList, object objItem)
		{
			View vwRow = null;
			// Keeps searching until a view bound to the item that carries a tap recognizer exists,
			// because the row may not have been built yet.
			AppUser.WaitFor(() => (vwRow = Find<View>(v => v.BindingContext == objItem && v.GestureRecognizers.OfType<TapGestureRecognizer>().Any(), vwList)) != null);
			Assert.NotNull(vwRow);
			// Fires the row's first tap recognizer, as a finger would.
			AppUser.OnMain(() => vwRow.GestureRecognizers.OfType<TapGestureRecognizer>().First().SendTapped(vwRow));
			AndroidDevice.DrainMainThread();
		}

		[Fact]
		public void UnknownSupplierBarcode_Associated_ThenFound()
		{
			// Lets the logged-in operator associate barcodes.
			AppSettings.Instance.AllowAllUsersToAssociate = true;
			AppUser.Open<PendingPurchaseOrderPageModel>();
			Tap("New");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is NewPurchaseOrderPageModel);
			var npmOrder = Assert.IsType<NewPurchaseOrderPageModel>(AppUser.Page.BindingContext);
			// The Yes answers the question raised by the unknown barcode, after which the
			// association page opens.
			AndroidDevice.AlertAnswers.Enqueue(true);
			AppUser.Scan("9312345678907", "EAN13");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is SupplierBarcodeAssociationPageModel);

			SearchBar sbSearch = Find<SearchBar>(s => true);
			AppUser.OnMain(() => { sbSearch.Text = "Beef"; sbSearch.OnSearchButtonPressed(); });
			var lvProducts = Find<Syncfusion.ListView.XForms.SfListView>(l => true);
			AppUser.WaitFor(() => lvProducts.ItemsSource is System.Collections.IList lstProducts && lstProducts.Count > 0);
			TapRow(lvProducts, ((System.Collections.IList)lvProducts.ItemsSource)[0]);
			// Waits for the modal that the row tap shows before pressing its Add button.
			AppUser.WaitFor(() => Find<Modals.Modal>(m => m.PopupShow) != null);
			Tap("Add");
			AppUser.WaitFor(() => AppUser.Page.BindingContext == npmOrder);

			// The same barcode is scanned again. It now has an association, so it adds an order
			// line instead of asking.
			AppUser.Scan("9312345678907", "EAN13");
			AppUser.WaitFor(() => npmOrder.OrderDetails.Count > 0);
			Assert.Equal("BEEF1", Assert.Single(npmOrder.OrderDetails).ProductCode);
			// The association is stored in ProductBarcodes under the supplier's name.
			Assert.Equal("BEEF1", m_rfFixture.Scalar("SELECT [fldProductCode] FROM [ProductBarcodes] WHERE [fldProductAltSupplier] = 'Acme Meats'"));
		}

		[Fact]
		public void PurchaseOrder_CartonsAndNonTraceableReceived_Completed()
		{
			AppUser.Open<ReceivingPageModel>();
			AppUser.Scan("PO100", "CODE128");
			// PO100 has two lines, so the wait covers both the page opening and its lines loading,
			// for up to 30.
			AppUser.WaitFor(() => AppUser.Page.BindingContext is PurchaseOrderDetailPageModel pdmOpen && pdmOpen.OrderDetailList?.Count == 2, 30);
			var pdmOrder = Assert.IsType<PurchaseOrderDetailPageModel>(AppUser.Page.BindingContext);
			// Reads how many of a product's line have been received so far.
			Func<string, decimal> fnReceived = strCode => pdmOrder.OrderDetailList.Single(d => d.ProductCode == strCode).OrderDetailQtyReceived;

			// GS1 carton label: GTIN, 15.00 kg under AI 3102, and serial 7001 under AI 21. Each
			// carton raises RCV1's received count by 1.
			AppUser.Scan("0109315550000013" + "3102001500" + "217001");
			AppUser.WaitFor(() => fnReceived("RCV1") == 1);
			AppUser.Scan("0109315550000013" + "3102001500" + "217002");
			AppUser.WaitFor(() => fnReceived("RCV1") == 2);
			AppUser.Scan("9315550000020", "EAN13");
			Entry entQty = null;
			AppUser.WaitFor(() => (entQty = Find<Entry>(e => e.Placeholder == "Quantity" && ((View)e.Parent).IsVisible)) != null);
			// A quantity of 0 must be refused with an alert that ends in "Quantity is invalid!".
			AppUser.OnMain(() => entQty.Text = "0");
			Tap("OK", b => b.Command == pdmOrder.NonTraceableCommand);
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Any(a => a.EndsWith("Quantity is invalid!")));
			// Scans again and enters 5, RCV2's full ordered quantity.
			AppUser.Scan("9315550000020", "EAN13");
			AppUser.WaitFor(() => (entQty = Find<Entry>(e => e.Placeholder == "Quantity" && ((View)e.Parent).IsVisible)) != null);
			AppUser.OnMain(() => entQty.Text = "5");
			Tap("OK", b => b.Command == pdmOrder.NonTraceableCommand);
			AppUser.WaitFor(() => fnReceived("RCV2") == 5);

			AppUser.Loaded();
			AndroidDevice.AlertAnswers.Enqueue(true);
			// Completes the order from the toolbar. The Yes queued before it answers the
			// confirmation.
			AppUser.OnMain(() => ((IMenuItemController)AppUser.Page.ToolbarItems.Single(t => t.Text == "Complete")).Activate());
			AppUser.WaitFor(() => AppUser.Page.BindingContext is ReceivingPageModel);

			// Three transactions carry the supplier text "Best Foods(PO100)": two RCV1 cartons and
			// one RCV2 row holding 5 units.
			Assert.Equal(3L, Convert.ToInt64(m_rfFixture.Scalar("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldTransactionSupplier] = 'Best Foods(PO100)'")));
			Assert.Equal(5m, Convert.ToDecimal(m_rfFixture.Scalar("SELECT [StockQty] FROM [TRANSACTION] WHERE [fldProductCode] = 'RCV2'")));
			Assert.Equal(DateTime.Today.AddDays(10), Convert.ToDateTime(m_rfFixture.Scalar("SELECT [fldTransactionExpiryDate] FROM [TRANSACTION] WHERE [fldProductCode] = 'RCV2'")));
			Assert.Equal(2m, Convert.ToDecimal(m_rfFixture.Scalar("SELECT [OrderDetailsQTYReceived] FROM [OrderDetail] WHERE [ProductCode] = 'RCV1'")));
			Assert.Equal(5m, Convert.ToDecimal(m_rfFixture.Scalar("SELECT [OrderDetailsQTYReceived] FROM [OrderDetail] WHERE [ProductCode] = 'RCV2'")));
			// Both lines are fully received, and the order is marked complete.
			Assert.True(Convert.ToBoolean(m_rfFixture.Scalar("SELECT [OrderIsCompleted] FROM [Order] WHERE [OrderNumber] = 'PO100'")));
		}

		[Fact]
		public void NonTraceable_ExpiryBeforeProduction_YesKeepsTheDatesOpen()
		{
			AppUser.Open<ReceivingPageModel>();
			AppUser.Scan("PO101", "CODE128");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is PurchaseOrderDetailPageModel pdmOpen && pdmOpen.OrderDetailList?.Count == 1, 30);
			var pdmOrder = Assert.IsType<PurchaseOrderDetailPageModel>(AppUser.Page.BindingContext);
			Func<Element, bool> fnShown = null;
			// An element counts as shown when it and every VisualElement above it is visible. The
			// walk ends as true at the null parent.
			fnShown = elView => elView == null || (!(elView is VisualElement veView) || veView.IsVisible) && fnShown(elView.Parent);
			Tap("Additional Info", fnShown);
			DatePicker dpExpiry = null;
			// Tells the expiry picker apart by its date: it must equal the page model's ExpDate,
			// differ from ProdDate, and be on screen.
			AppUser.WaitFor(() => (dpExpiry = Find<DatePicker>(d => d.Date == pdmOrder.ExpDate && d.Date != pdmOrder.ProdDate && fnShown(d))) != null);
			// Sets the expiry one day before the production date, which makes the dates invalid.
			AppUser.OnMain(() => dpExpiry.Date = pdmOrder.ProdDate.AddDays(-1));
			Tap("Save", fnShown);

			AppUser.Scan("9315550000020", "EAN13");
			Entry entQty = null;
			AppUser.WaitFor(() => (entQty = Find<Entry>(e => e.Placeholder == "Quantity" && ((View)e.Parent).IsVisible)) != null);
			AppUser.OnMain(() => entQty.Text = "5");
			// The Yes answers the question that the invalid dates raise when the line is
			// confirmed.
			AndroidDevice.AlertAnswers.Enqueue(true);
			Tap("OK", b => b.Command == pdmOrder.NonTraceableCommand);
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Any(a => a.Contains("Please Select an Expiry Date!")));
			AppUser.WaitFor(() => false, 1);
			// After the alert, both popups must still be open, so the operator can choose the
			// dates again.
			Assert.True(pdmOrder.IsPopup && pdmOrder.IsPopupBatch);
		}

		[Fact]
		public void NewPurchaseOrder_FromTemplate_SavedAndUploaded()
		{
			AppUser.Open<PendingPurchaseOrderPageModel>();
			Tap("New");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is NewPurchaseOrderPageModel);
			var npmOrder = Assert.IsType<NewPurchaseOrderPageModel>(AppUser.Page.BindingContext);
			// The supplier picker is the first picker that has items.
			Picker pkrSupplier = Find<Picker>(p => p.ItemsSource != null);
			AppUser.OnMain(() => pkrSupplier.SelectedItem = pkrSupplier.ItemsSource.Cast<Supplier>().Single(s => s.SupplierCode == "ACME"));

			Tap("Recall Template");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is OrderTemplatesPageModel);
			SfDataGrid sdgTemplates = Find<SfDataGrid>(g => true);
			AppUser.WaitFor(() => sdgTemplates.ItemsSource is System.Collections.IList lstNames && lstNames.Count > 0);
			TapRow(sdgTemplates, ((System.Collections.IEnumerable)sdgTemplates.ItemsSource).Cast<OrderTemplateName>().Single(t => t.TemplateName == "Weekly"));
			Tap("Ok");
			// The template's lines arrive back on the same order page model. More than one line
			// means both BEEF1 and TPL2 are loaded.
			AppUser.WaitFor(() => AppUser.Page.BindingContext == npmOrder && npmOrder.OrderDetails.Count > 1);
			Assert.Equal(new[] { "BEEF1", "TPL2" }, npmOrder.OrderDetails.Select(d => d.ProductCode).OrderBy(c => c));

			Tap("Save");
			// Upload is enabled only after the save, so the test waits for that before tapping it.
			AppUser.WaitFor(() => Find<Button>(b => b.Text == "Upload").IsEnabled);
			Tap("Upload");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is PendingPurchaseOrderPageModel);

			// Exactly one order for ACME, with quantities adding up to 10 + 4 = 14 for its two
			// products.
			Assert.Equal(1L, Convert.ToInt64(m_rfFixture.Scalar("SELECT COUNT(*) FROM [Order] WHERE [SupplierCode] = 'ACME'")));
			Assert.Equal(14m, Convert.ToDecimal(m_rfFixture.Scalar("SELECT SUM([OrderDetailsQTY]) FROM [OrderDetail] INNER JOIN [Order] ON [Order].[OrderID] = [OrderDetail].[OrderID] WHERE [SupplierCode] = 'ACME' AND [ProductCode] IN ('BEEF1', 'TPL2')")));
		}

		[Fact]
		public void ReceivingLineDetails_PickedBatchExpiryAndLock_SavedOnTheLine()
		{
			// Batch 8101 is dated today so that the page's batch list offers it.
			DataFixture.Sql(m_rfFixture.PcsConnection, "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchActive], [fldBatchCount], [fldBatchWeight]) VALUES (8101, @Date, 'Receiving', 1, 0, 0)", ("@Date", DateTime.Today));
			// The line starts on batch 1, with expiry today plus 10 and locked. The page edits
			// this same object, and the assertions read it back.
			OrderLineDetails oldLine = new OrderLineDetails { SelectedBatch = new Batch { BatchNo = 1, BatchDate = DateTime.Today }, ProdDate = DateTime.Today, ExpDate = DateTime.Today.AddDays(10), IsOrderLocked = true };
			ReceivingLineDetailsPageModel rlpLine = AppUser.Open<ReceivingLineDetailsPageModel>(oldLine);
			Tap("Batch");
			AppUser.WaitFor(() => Find<Syncfusion.ListView.XForms.SfListView>(l => true) != null);
			TapRow(Find<Syncfusion.ListView.XForms.SfListView>(l => true), rlpLine.BatchList.Single(b => b.BatchNo == 8101));
			Tap("Ok");
			// The LOCK tap turns the lock off, as the last assertion expects.
			Tap("LOCK");
			AppUser.OnMain(() => AppUser.Page.FindByName<DatePicker>("datePickerExpiryDate").Date = DateTime.Today.AddDays(20));
			Tap("Save");
			// Saving leaves the page, which is when the changes must be on the line.
			AppUser.WaitFor(() => !(AppUser.Page.BindingContext is ReceivingLineDetailsPageModel));

			Assert.Equal(8101, oldLine.SelectedBatch.BatchNo);
			Assert.Equal(DateTime.Today.AddDays(20), oldLine.ExpDate);
			Assert.False(oldLine.IsOrderLocked);
		}
	}
}
