/*
 * Exercises the system screens on StartFixture's shared databases: scanner routing, Settings,
 * Database Settings, Suppliers, Validate SMS Orders, plus a container query that crosses from the
 * PCS to the SMS database. Views takes a snapshot of the page's elements on the main thread. Test
 * code then filters that snapshot with no further main-thread access, and Click acts on the
 * result. Each test logs in for itself. OrderContainers alone calls Container directly, with no
 * page.
 */
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Android.StandIn;
using Syncfusion.ListView.XForms;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Container_Logic;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views.Suppliers;
using Valtatia.PCS.Mobile.Views.System;
using Xamarin.Forms;
using Xunit;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The system screens as a user reaches them (AppUser): the hardware scanner, Settings, Database
	/// Settings, Barcode Validation, Suppliers and Validate SMS Orders; and the SQL Server stand-in
	/// answering a query that names a table of the other database.
	/// </summary>
	[Collection("Start")]
	public class SystemJobsTests
	{
		readonly StartFixture m_sfFixture;

		public SystemJobsTests(StartFixture sfFixture)
		{
			m_sfFixture = sfFixture;
		}

		/// <summary>A screen that only counts the scans that reach it.</summary>
		sealed class ScanCounter : IBarcodeListener
		{
			/// <summary>
			/// Lets the test count how many scans reach a page whose binding context listens for
			/// barcodes.
			/// </summary>
			public int Scans;
			public void BarcodeScanned(string strBarcode, string strSymbologyName) { Scans++; }
		}

		static T[] Views<T>() where T : Element
		{
			Element[] aelViews = null;
			// Duplicates are removed before filtering by type.
			AppUser.OnMain(() => aelViews = PageTests.Descendants(AppUser.Page).Distinct().ToArray());
			return aelViews.OfType<T>().ToArray();
		}

		static void Click(string strText)
		{
			Button bButton = Views<Button>().First(b => b.Text == strText && b.IsVisible);
			AppUser.OnMain(() => ((IButtonController)bButton).SendClicked());
		}

		[Fact]
		public void HardwareScan_AfterTheStart_ReachesTheOpenScreenOnce_AndALabelsCountShows()
		{
			AppUser.Login(m_sfFixture);
			AppUser.Open<BarcodeValidationPageModel>();
			// The condition never holds, so this waits out its whole timeout of 1 as a fixed pause
			// before scanning.
			AppUser.WaitFor(() => false, 1);

			AppUser.Scan("01093000000000293012");
			BarcodeValidationPageModel bvpLabel = (BarcodeValidationPageModel)AppUser.Page.BindingContext;
			AppUser.WaitFor(() => bvpLabel.FullBarcode != null && !bvpLabel.IsBusy);
			Assert.Equal("01093000000000293012", bvpLabel.FullBarcode);
			// A label's count (AI 30) shows in the page's quantity field.
			AppUser.OnMain(() => { bvpLabel.ProductQuantity = 12; bvpLabel.HasCount = true; });
			Assert.Contains("12", Views<Entry>().Where(e => e.IsVisible).Select(e => e.Text));

			var scCounter = new ScanCounter();
			// A new page whose binding context is the counter is pushed on top, so it is the open
			// screen.
			AppUser.OnMain(() => _ = AppUser.Main.Navigation.PushAsync(new ContentPage { BindingContext = scCounter }));
			AppUser.Scan("9300000000029", "EAN13");
			// Waits for a second delivery that must not come. Exactly one scan arrives and exactly
			// one reader is open.
			AppUser.WaitFor(() => scCounter.Scans > 1, 1);
			Assert.Equal(1, scCounter.Scans);
			Assert.Equal(1, ScannerHardware.OpenReaders);
		}

		[Fact]
		public void Settings_ShowTheStoredValues_AndSaveAChangeMadeOnThePage()
		{
			// The stored name is put back at the end for later tests.
			string strOldName = AppSettings.Instance.SetDeviceName;
			AppUser.Login(m_sfFixture);
			SettingPageModel spmSettings = AppUser.Open<SettingPageModel>();
			AppUser.WaitFor(() => spmSettings.Sites.Count > 0, 5);

			Entry eName = Views<Entry>().Single(e => e.Placeholder == "Device Name");
			Assert.Equal(strOldName ?? "", eName.Text ?? "");
			// The list view must be bound to the model's own list instance.
			Assert.Same(spmSettings.CartCountList, Views<SfListView>().Single().ItemsSource);
			AppUser.OnMain(() => eName.Text = "HH-07");
			Click("Save");
			AppUser.WaitFor(() => AppSettings.Instance.SetDeviceName == "HH-07");

			Assert.Equal("HH-07", AppSettings.Instance.SetDeviceName);
			AppSettings.Instance.SetDeviceName = strOldName;
		}

		[Fact]
		public void DatabaseSettings_TestAndSave_OnThePage_TestsTheConnectionShown()
		{
			AppUser.Login(m_sfFixture);
			AppUser.Open<SettingPageModel>();
			Click("Database Settings");
			AppUser.WaitFor(() => AppUser.Page.BindingContext is DatabaseSettingPageModel);
			Assert.NotEmpty(Views<Picker>().Single().ItemsSource);
			// The text of the button that opens the PCS database's fields.
			Click("database PCS Database");

			var sbBuilder = new System.Data.SqlClient.SqlConnectionStringBuilder(m_sfFixture.PcsConnection);
			// Entries with a placeholder are filled in layout order, so this array must follow
			// that order.
			string[] astrTyped = { sbBuilder.DataSource, sbBuilder.InitialCatalog, sbBuilder.UserID, sbBuilder.Password, "5" };
			Entry[] aeEntries = Views<Entry>().Where(e => e.Placeholder != null).ToArray();
			AppUser.OnMain(() => { for (int intEntry = 0; intEntry < astrTyped.Length; intEntry++) aeEntries[intEntry].Text = astrTyped[intEntry]; });
			Click("Test & Save");
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);

			Assert.Equal("Information: Tested Successfully!", AndroidDevice.AlertsShown.First());
		}

		[Fact]
		public void Suppliers_ListTheMatches_AndSayNoRecordsOnlyWhenNoneMatch()
		{
			using (var scConnection = new WebService.SqlConnection(m_sfFixture.PcsConnection))
			{
				scConnection.Open();
				// All suppliers are replaced by one row, inserted by column position.
				StartFixture.Run(scConnection, "DELETE FROM [Supplier]; INSERT INTO [Supplier] VALUES ('Green Farms', 'GF1', 1)");
			}
			AppUser.Login(m_sfFixture);
			AppUser.Open<SuppliersPageModel>();
			Entry eSearch = Views<Entry>().Single();

			// "gf" must find Green Farms, though only its code GF1 holds those letters, and in
			// another case.
			AppUser.OnMain(() => { eSearch.Text = "gf"; eSearch.SendCompleted(); });
			AppUser.WaitFor(() => Views<Label>().Any(l => l.Text == "Green Farms"));
			// The No Records label's parent stays hidden while something matches.
			Assert.False(((View)Views<Label>().Single(l => l.Text?.StartsWith("No Records Found!") == true).Parent).IsVisible);
			AppUser.OnMain(() => { eSearch.Text = "zz"; eSearch.SendCompleted(); });
			AppUser.WaitFor(() => !Views<Label>().Any(l => l.Text == "Green Farms"));
			Assert.True(((View)Views<Label>().Single(l => l.Text?.StartsWith("No Records Found!") == true).Parent).IsVisible);
		}

		[Fact]
		public async Task OrderContainers_NameTheSmsTablesByDatabase_OnThePcsConnection()
		{
			using (var scConnection = new WebService.SqlConnection(m_sfFixture.SmsConnection))
			{
				scConnection.Open();
				// Old rows are deleted first so the order keeps a single line across runs.
				StartFixture.Run(scConnection, "DELETE FROM [OrdersDetails] WHERE [OrderID] = 77; DELETE FROM [Product] WHERE [ProductPLUCode] = 'BEEF1'; INSERT INTO [Product] ([ProductPLUCode]) VALUES ('BEEF1')");
				StartFixture.Run(scConnection, "INSERT INTO [OrdersDetails] ([OrderID], [ProductID], [OrderItemQuantity]) SELECT 77, [ProductID], 3 FROM [Product] WHERE [ProductPLUCode] = 'BEEF1'");
			}

			// The PCS connection must answer a query that names SMS tables.
			DataTable dtContainers = await Container.GetOrderContainersAsync(m_sfFixture.PcsConnection, m_sfFixture.SmsConnection, 77, "BEEF1");

			DataRow drRow = Assert.Single(dtContainers.Rows.Cast<DataRow>());
			Assert.Equal("Beef rump", drRow["fldProductDescription"]);
			// The count is the order line's quantity of 3; the description is not written here.
			Assert.Equal(3, drRow["Count"]);
			Assert.Equal(77, drRow["OrderID"]);
		}

		[Fact]
		public void ValidateSmsOrders_OnANewDatabase_CreatesItsTable_WithoutTheAlert()
		{
			using (var scConnection = new WebService.SqlConnection(m_sfFixture.SmsConnection))
			{
				scConnection.Open();
				// Dropped so the page must create the table itself.
				StartFixture.Run(scConnection, "DROP TABLE IF EXISTS [ValidateOrders]");
			}
			AppUser.Login(m_sfFixture);
			AppUser.Open<ValidateSMSOrdersPageModel>();
			AppUser.WaitFor(() => DBSQLGeneral.TableExists(m_sfFixture.SmsConnection, "ValidateOrders"));
			// A pause so any late alert has time to appear before the check.
			AppUser.WaitFor(() => false, 1);

			Assert.True(DBSQLGeneral.TableExists(m_sfFixture.SmsConnection, "ValidateOrders"));
			Assert.DoesNotContain(AndroidDevice.AlertsShown, a => a.Contains("Unable to create ValidateOrders Table!"));
		}
	}
}
