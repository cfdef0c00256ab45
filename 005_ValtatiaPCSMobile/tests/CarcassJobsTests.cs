/*
 * Drives the carcass screens as an operator would. Each test opens a page model through AppUser,
 * types into named controls and raises their Completed events, presses buttons and feeds hardware
 * scans, then checks both the page model and the PCS database. CarcassFixture extends
 * StartFixture: it registers the Android PCSWebService implementation and seeds lot 42, kills 1001
 * and 1002, a species, label type 7 and customer 5. Every test in the Carcass collection shares
 * that one fixture, so the tests run one after another. Control access goes through
 * AppUser.OnMain, and WaitFor holds until the asynchronously loading page models reach the
 * expected state.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Android.StandIn;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views;
using Valtatia.PCS.Mobile.Views.Carcass;
using Valtatia.Stubs.PCSWebServiceOld;
using Xamarin.Forms;
using Xunit;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// StartFixture's databases with two kills (1001, 1002) of lot 42, a customer, a species and the
	/// carcass tag label type; the old PCS web service reached through the Android head's
	/// PCSWebService (008), as on a device.
	/// </summary>
	public class CarcassFixture : StartFixture, IAsyncLifetime
	{
		/// <summary>
		/// The class restates IAsyncLifetime, so xUnit calls this method even though it only hides
		/// the base one with new. It must therefore call base.InitializeAsync itself, before
		/// seeding, so the schemas exist when the inserts run.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();
			// From here on, DependencyService hands out this platform class wherever the app asks
			// for IPCSWebService.
			DependencyService.Register<IPCSWebService, Valtatia.PCS.Mobile.Droid.PlatformDependencies.PCSWebService>();
			using (var scConnection = new WebService.SqlConnection(PcsConnection))
			{
				scConnection.Open();
				Run(scConnection, "INSERT INTO [LOT] ([fldLotID], [fldLotNumber], [fldDate], [fldMSABreedPerc]) VALUES (1, 42, '2024-05-01', '50')");
				// IDENTITY_INSERT fixes the kill numbers at 1001 and 1002 so the tests can scan
				// them. Both kills belong to lot ID 1 inserted above, and their weights of 300 and
				// 280 are what the delivery test sums to 580.
				Run(scConnection, "SET IDENTITY_INSERT [KILL] ON; INSERT INTO [KILL] ([fldKillNumber], [fldKillDate], [fldKillWeight], [fldLotID], [fldBodyNo]) VALUES (1001, GETDATE(), 300, 1, 1), (1002, GETDATE(), 280, 1, 2); SET IDENTITY_INSERT [KILL] OFF;");
				Run(scConnection, "INSERT INTO [SPECIE] ([fldSpecieDescription], [fldSpecieCode], [fldSpecieActive]) VALUES ('BEEF', 1, 1)");
				// Label type 7 is the type the reprint test expects a print job for.
				Run(scConnection, "INSERT INTO [MobileLabelTypes] ([Enabled], [MobileLabelTypeID], [LabelName]) VALUES (1, 7, 'Carcass Tag')");
			}
			using (var scConnection = new WebService.SqlConnection(SmsConnection))
			{
				scConnection.Open();
				// The customer goes into the SMS database over its own connection. The delivery
				// test expects this ID, 5, on the delivery it creates.
				Run(scConnection, "INSERT INTO [CUSTOMER] ([fldCustomerID], [fldCustomerName]) VALUES (5, 'Town Butcher')");
			}
		}

	}

	[CollectionDefinition("Carcass")]
	public class CarcassCollection : ICollectionFixture<CarcassFixture>
	{
	}

	/// <summary>
	/// The carcass jobs as the operator does them: screens pushed from the main container, fields
	/// typed on the page, buttons pressed, tags scanned with the hardware scanner.
	/// </summary>
	[Collection("Carcass")]
	public class CarcassJobsTests
	{
		readonly CarcassFixture m_cfFixture;

		public CarcassJobsTests(CarcassFixture cfFixture)
		{
			m_cfFixture = cfFixture;
			// xUnit builds a new instance for every test, so the login runs before each test
			// against the shared fixture.
			AppUser.Login(cfFixture);
		}

		static void Press(string strButton)
		{
			// FindByName searches the page currently shown, and the click is raised on the main
			// thread like any other control access.
			AppUser.OnMain(() => AppUser.Page.FindByName<Button>(strButton).SendClicked());
		}

		/// <summary>Types the values into the grading fields (each ended with Enter) and presses Grade.</summary>
		static void Grade(MSAGradingPageModel mgpGrading, string strKill)
		{
			// Each row pairs a control name with the text typed into it, kill number first. The
			// grading test later reads grade 4, meat colour 1B and pH 5.60 back from KILL.
			string[,] astrFields = { { "entryKillNumber", strKill }, { "entryDNA", "123" }, { "entryHump", "100" }, { "entryEMA", "80" }, { "entryOSS", "150" }, { "entryAUSMB", "3" }, { "entryMSAMB", "350" }, { "entryMC", "1B" }, { "entryFC", "2" }, { "entryHidePD", "1" }, { "entryRibFat", "10" }, { "entryRib", "10" }, { "entryGrade", "4" }, { "entryPHU", "5.60" }, { "entryTemp", "8.0" }, { "entryFailMisc", "0" } };
			AppUser.OnMain(() =>
			{
				for (int i = 0; i < astrFields.GetLength(0); i++)
				{
					CustomEntry ceField = AppUser.Page.FindByName<CustomEntry>(astrFields[i, 0]);
					ceField.Text = astrFields[i, 1];
					// SendCompleted raises the field's Completed event as pressing Enter would;
					// setting Text alone does not.
					ceField.SendCompleted();
				}
			});
			Press("btnGrade");
			// Both outcomes, received grade and default grade, begin with "Grade ", so the caller
			// can then assert which one occurred.
			AppUser.WaitFor(() => mgpGrading.MessageError.StartsWith("Grade "));
		}

		[Fact]
		public void CarcassDelivery_TwoScannedKills_AreReceivedOnANewDelivery()
		{
			CarcassDeliveryPageModel cdpDelivery = AppUser.Open<CarcassDeliveryPageModel>();
			// The customer list must load before index 0 is picked; the fixture seeds a single
			// customer.
			AppUser.WaitFor(() => cdpDelivery.CustomerList.Count > 0);
			AppUser.OnMain(() =>
			{
				AppUser.Page.FindByName<CustomSelectAllEntry>("txtTruckRego").Text = "TRK 01";
				AppUser.Page.FindByName<CustomPicker>("pckCustomer").SelectedIndex = 0;
			});
			Press("btnNew");
			// btnNew creates the delivery asynchronously, so the scans wait until its ID is set.
			AppUser.WaitFor(() => !string.IsNullOrEmpty(cdpDelivery.DeliveryID));

			AppUser.Scan("1001", "CODE128");
			// Waiting on the item count after each scan keeps the two scans in order.
			AppUser.WaitFor(() => cdpDelivery.CarcassDeliveryItemList.Count == 1);
			AppUser.Scan("1002", "CODE128");
			AppUser.WaitFor(() => cdpDelivery.CarcassDeliveryItemList.Count == 2);

			// The newest scan is listed first, so 1002 comes before 1001.
			Assert.Equal(new long[] { 1002, 1001 }, cdpDelivery.CarcassDeliveryItemList.Select(d => d.KillNumber));
			// 300 + 280 = 580, the kill weights seeded by the fixture, summed over this delivery's
			// stored items.
			Assert.Equal(580m, Convert.ToDecimal(CarcassFixture.Sql(m_cfFixture.PcsConnection, "SELECT SUM([fldDeliveryWeight]) FROM [DELIVERYITEMS] WHERE [fldDeliveryID] = " + cdpDelivery.DeliveryID)));
			Assert.Equal(5L, Convert.ToInt64(CarcassFixture.Sql(m_cfFixture.PcsConnection, "SELECT [fldCustomerID] FROM [DELIVERY] WHERE [fldDeliveryID] = " + cdpDelivery.DeliveryID)));
		}

		[Fact]
		public void CarcassDelivery_EachSwipedRow_IsDeleted()
		{
			// The test seeds its own kills, 1003 and 1004, so deleting rows leaves the kills other
			// tests deliver untouched.
			CarcassFixture.Sql(m_cfFixture.PcsConnection, "SET IDENTITY_INSERT [KILL] ON; INSERT INTO [KILL] ([fldKillNumber], [fldKillDate], [fldKillWeight], [fldLotID], [fldBodyNo]) VALUES (1003, GETDATE(), 300, 1, 3), (1004, GETDATE(), 280, 1, 4); SET IDENTITY_INSERT [KILL] OFF;");
			CarcassDeliveryPageModel cdpDelivery = AppUser.Open<CarcassDeliveryPageModel>();
			AppUser.WaitFor(() => cdpDelivery.CustomerList.Count > 0);
			AppUser.OnMain(() =>
			{
				AppUser.Page.FindByName<CustomSelectAllEntry>("txtTruckRego").Text = "TRK 02";
				AppUser.Page.FindByName<CustomPicker>("pckCustomer").SelectedIndex = 0;
			});
			Press("btnNew");
			AppUser.WaitFor(() => !string.IsNullOrEmpty(cdpDelivery.DeliveryID));
			AppUser.Scan("1003", "CODE128");
			AppUser.WaitFor(() => cdpDelivery.CarcassDeliveryItemList.Count == 1);
			AppUser.Scan("1004", "CODE128");
			AppUser.WaitFor(() => cdpDelivery.CarcassDeliveryItemList.Count == 2);

			// each row is swiped open and its delete icon tapped, answering Yes
			for (int intLeft = 1; intLeft >= 0; intLeft--)
			{
				// The Yes answer is queued before the tap, so the confirmation the delete raises
				// finds it waiting. intLeft is the row count expected after this pass: 1, then 0.
				AndroidDevice.AlertAnswers.Enqueue(true);
				AppUser.OnMain(() =>
				{
					View vwGrid = AppUser.Page.FindByName<View>("dgCarcassDeliveryItems");
					// The first descendant that carries a swipe recognizer is taken as the row;
					// after each delete, the remaining row comes first.
					var vwRow = StockJobsTests.Descendants(vwGrid).OfType<View>().First(v => v.GestureRecognizers.OfType<SwipeGestureRecognizer>().Any());
					// The left swipe exposes the row's delete icon, which is then found as the
					// first tap recognizer that has a command.
					vwRow.GestureRecognizers.OfType<SwipeGestureRecognizer>().First(g => g.Direction == SwipeDirection.Left).SendSwiped(vwRow, SwipeDirection.Left);
					TapGestureRecognizer tgrDelete = StockJobsTests.Descendants(vwGrid).OfType<View>().SelectMany(v => v.GestureRecognizers.OfType<TapGestureRecognizer>()).FirstOrDefault(g => g.Command != null);
					Assert.NotNull(tgrDelete);
					tgrDelete.Command.Execute(tgrDelete.CommandParameter);
				});
				// The wait also requires IsBusy to clear, so the delete has finished before the
				// next swipe or the database check.
				AppUser.WaitFor(() => cdpDelivery.CarcassDeliveryItemList.Count == intLeft && !cdpDelivery.IsBusy);
				Assert.Equal(intLeft, cdpDelivery.CarcassDeliveryItemList.Count);
			}
			// The rows are gone from DELIVERYITEMS too, not only from the list.
			Assert.Equal(0L, Convert.ToInt64(CarcassFixture.Sql(m_cfFixture.PcsConnection, "SELECT COUNT(*) FROM [DELIVERYITEMS] WHERE [fldDeliveryID] = " + cdpDelivery.DeliveryID)));
		}

		[Fact]
		public void MSAGrading_GradeFromTheOldWebService_OrTheDefaultGrade_DataSaved()
		{
			string strGrades = Path.Combine(TestSetup.DataFolder, "grades");
			Directory.CreateDirectory(strGrades);
			// Only kill 1001 gets a grade file, holding 3. The test expects that grade for 1001
			// and the default 5 for 1002.
			File.WriteAllText(Path.Combine(strGrades, "1001.txt"), "3");
			using (PCSWebServiceHost pwhService = new PCSWebServiceHost(strGrades))
			{
				pwhService.Start();
				// Pointing the old web service URL at the local host makes the grading page fetch
				// grades from it.
				AppSettings.Instance.PCSWebServiceOldUrl = pwhService.Url;
				MSAGradingPageModel mgpGrading = AppUser.Open<MSAGradingPageModel>();
				// Typing waits until MCList has filled and IsBusy has cleared.
				AppUser.WaitFor(() => mgpGrading.MCList.Count > 0 && !mgpGrading.IsBusy);

				Grade(mgpGrading, "1001");
				Assert.Equal("Grade received!", mgpGrading.MessageError);
				Assert.Equal("3", mgpGrading.PBR);

				// btnClear empties the form, so the second kill is graded from scratch.
				Press("btnClear");
				Grade(mgpGrading, "1002");
				Assert.Equal("Grade not found, default grade!", mgpGrading.MessageError);
				Assert.Equal("5", mgpGrading.PBR);
			}
			// Both kills were saved with the typed values, whichever way their grade was found.
			Assert.Equal(2, Convert.ToInt32(CarcassFixture.Sql(m_cfFixture.PcsConnection, "SELECT COUNT(*) FROM [KILL] WHERE [fldMSAGradeCode] = 4 AND [fldMSAMeatColour] = '1B' AND [fldMSAPHU] = 5.6")));
		}

		[Fact]
		public void MSALot_OpenedFromGrading_ShowsTheScannedKillsLot()
		{
			// A stored AUSMB of 0 on kill 1001 must appear in the field after the scan.
			CarcassFixture.Sql(m_cfFixture.PcsConnection, "UPDATE [KILL] SET [fldMSAAUSMB] = 0 WHERE [fldKillNumber] = 1001");
			MSAGradingPageModel mgpGrading = AppUser.Open<MSAGradingPageModel>();
			AppUser.WaitFor(() => mgpGrading.MCList.Count > 0 && !mgpGrading.IsBusy);

			AppUser.Scan("1001", "CODE128");
			// Scanning the kill loads its details, including the fixture's lot ID 1.
			AppUser.WaitFor(() => mgpGrading.LotID == 1);
			Assert.Equal("0", AppUser.Page.FindByName<CustomEntry>("entryAUSMB").Text); // AUS marbling 0 is a grade, not blank
			Press("btnLot");
			// The lot page is pushed asynchronously, so the wait checks the page type before
			// casting its binding context and reading lot number 42.
			AppUser.WaitFor(() => AppUser.Page is MSALotPage && ((MSALotPageModel)AppUser.Page.BindingContext).LotNumber == 42);

			MSALotPageModel mlpLot = Assert.IsType<MSALotPageModel>(AppUser.Page.BindingContext);
			Assert.Equal(1, mlpLot.LotID);
			// The value matches the lot's fldMSABreedPerc, which was seeded as the text '50'.
			Assert.Equal("50", mlpLot.Breed);
		}

		[Fact]
		public void ReprintCarcassTag_ScannedTag_IsRecordedAndItsLabelQueued()
		{
			ReprintCarcassTagPageModel rctReprint = AppUser.Open<ReprintCarcassTagPageModel>();
			AppUser.WaitFor(() => rctReprint.SpeciesList.Count > 0);
			AppUser.OnMain(() =>
			{
				// Index 1 of the run picker is the run the test later expects stored as '2'.
				AppUser.Page.FindByName<Picker>("pckRunNos").SelectedIndex = 1;
				AppUser.Page.FindByName<Picker>("pckSpecies").SelectedIndex = 0;
			});

			AppUser.Scan("M0001200345000000001234", "CODE128");
			AppUser.WaitFor(() => rctReprint.TotalScanned == "Total Scanned: 1");

			// The assertion message joins every alert shown, so a failure reports what the app
			// said about the scan.
			Assert.True(rctReprint.TotalScanned == "Total Scanned: 1", string.Join(" | ", AndroidDevice.AlertsShown.Select(a => a.ToString())));
			// The skinning row is found by run, species and the values the test expects from the
			// scanned tag. Its ID keys the print job checked next.
			string strID = CarcassFixture.Sql(m_cfFixture.PcsConnection, "SELECT [KillSkinningID] FROM [KillSkinning] WHERE [KillSkinningRunNo] = '2' AND [KillSkinningSpecie] = 'BEEF' AND [KillSkinningShooterID] = '345' AND [KillSkinningUCID] = '000000001234'").ToString();
			// Exactly one job of label type 7 is queued for that row.
			Assert.Equal(1, Convert.ToInt32(CarcassFixture.Sql(m_cfFixture.PcsConnection, "SELECT COUNT(*) FROM [MobileLabelPrintJobs] WHERE [MobileLabelTypeID] = 7 AND [PrimaryKey] = '" + strID + "'")));
		}
	}
}
