/*
 * Drives the production screens (batch boning, carcass receive, batch transfer, bucket production,
 * and sub-operation with its recall) against the shared StartFixture's PCS database. Each test
 * first writes the batches, products, config or transactions it needs through Scalar. It then logs
 * in, opens its page model with AppUser.Open, and feeds it hardware scans, clicks and row taps on
 * the main thread. It finishes by counting rows in SQL and reading the alerts AndroidDevice
 * recorded. All tests share one database, so each one uses its own batch numbers and product
 * codes.
 */
using System;
using System.Linq;
using Android.StandIn;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xunit;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The production jobs as an operator does them: from the main container, with batches,
	/// sizes, products and cartons made in the PCS database, through the pages and the device's
	/// hardware scanner.
	/// </summary>
	[Collection("Start")]
	public class ProductionJobsTests
	{
		readonly StartFixture m_sfFixture;

		public ProductionJobsTests(StartFixture sfFixture)
		{
			m_sfFixture = sfFixture;
		}

		/// <summary>
		/// Runs one SQL batch with named parameters on the PCS connection and returns the value the
		/// fixture's Sql gives back for it.
		/// </summary>
		object Scalar(string strSql, params (string, object)[] atParams) => DataFixture.Sql(m_sfFixture.PcsConnection, strSql, atParams);

		/// <summary>A batch of today and a size (once), for the batch screens.</summary>
		long NewBatch(long lngBatchNo)
		{
			// Size 1 is inserted only when it is missing, so several tests can call this against
			// the shared database without a key clash.
			Scalar("IF NOT EXISTS (SELECT * FROM [Size] WHERE [fldSizeID] = 1) INSERT INTO [Size] VALUES (1, 'SIDE', 1, 0.5)");
			// SCOPE_IDENTITY gives the new batch's identity, which is returned as a long. Each
			// test passes its own batch number, such as 7101 or 7201.
			return Convert.ToInt64(Scalar("INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchActive], [fldBatchCount], [fldBatchWeight]) VALUES (@No, @Date, 'Boning', 1, 0, 0); SELECT SCOPE_IDENTITY();", ("@No", lngBatchNo), ("@Date", DateTime.Today)));
		}

		static void Click(string strButton)
		{
			// Looks the button up by its name on the top page before clicking it on the main
			// thread, then runs the queued main-thread work.
			Button btnButton = AppUser.Page.FindByName<Button>(strButton);
			AppUser.OnMain(() => btnButton.SendClicked());
			AndroidDevice.DrainMainThread();
		}

		[Fact]
		public void BatchBone_UploadsTwoBonedKills_AsBatchDetails()
		{
			long lngBatchID = NewBatch(7101);
			AppUser.Login(m_sfFixture);
			BatchBonePageModel bbpBone = AppUser.Open<BatchBonePageModel>();
			// Selecting a row requires both the size list and the new batch to be loaded, so the
			// test waits for both.
			AppUser.WaitFor(() => bbpBone.SelectedSize != null && bbpBone.BatchList?.Any(b => b.BatchID == lngBatchID) == true);

			ReceivingJobsTests.TapRow(AppUser.Page.FindByName<View>("dgBatchBone"), bbpBone.BatchList.First(b => b.BatchID == lngBatchID));
			Click("btnSelectBatch");
			AppUser.WaitFor(() => bbpBone.BatchID == lngBatchID.ToString());
			foreach (string strKill in new[] { "71011", "71012" })
			{
				// Two hand-entered kills, 71011 and 71012, at 98.5 kg each. The first assertion at
				// the end counts exactly these two.
				bbpBone.KillNumber = strKill;
				bbpBone.Weight = "98.5";
				Click("btnAdd");
				AppUser.WaitFor(() => bbpBone.BatchDetailList.Any(r => r.KillNumber.ToString() == strKill));
			}
			// Fast scans: a partial read adds nothing; a 16-character scale label adds kill 789 + 4123456 at 25.0 kg less 2.7%
			AppUser.OnMain(() => AppUser.Page.FindByName<Syncfusion.XForms.Buttons.SfCheckBox>("chkFastScan").IsChecked = true);
			AppUser.Scan("12345678", "CODE128");
			AppUser.Scan("4123456007890250", "CODE128");
			// Three rows means two typed kills plus one from the full scale label. The partial
			// read adds no row.
			AppUser.WaitFor(() => bbpBone.BatchDetailList.Count == 3 && !bbpBone.IsBusy);
			// Assert.Single also proves that the full label raised no alert.
			Assert.Equal("Scan Error: Partial Barcode Scan Occurred, Please Scan again.", Assert.Single(AndroidDevice.AlertsShown));
			// The Yes is queued for the confirmation that the upload asks for.
			AndroidDevice.AlertAnswers.Enqueue(true);
			Click("btnUpload");
			AppUser.WaitFor(() => bbpBone.ProgressFinished, 20);

			Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [BatchDetails] WHERE [fldBatchID] = @ID AND [fldBatchDetailsWeight] = 98.5", ("@ID", lngBatchID))));
			// The scale label gives 25.0 kg. Taking away 2.7% gives 24.325, which the test expects
			// to be stored as 24.3 under kill number 7894123456.
			Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [BatchDetails] WHERE [fldBatchID] = @ID AND [fldKillNumber] = 7894123456 AND [fldBatchDetailsWeight] = 24.3", ("@ID", lngBatchID))));
		}

		[Fact]
		public void CarcassReceive_TakesTwoGS1CarcassLabels_FromTheHardwareScanner()
		{
			long lngBatchID = NewBatch(7201);
			// Gives the GTIN in the carcass labels a product to resolve to.
			Scalar("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductActive]) VALUES ('CARC1', '930000000004', 'Pork side', 1)");
			AppUser.Login(m_sfFixture);
			// Passes the batch as GetBatchByDate returns it, so the page opens on the batch the
			// test made.
			Batch bBatch = DBSQLBatch.GetBatchByDate(m_sfFixture.PcsConnection, DateTime.Today).First(b => b.BatchID == lngBatchID);
			CarcassReceivePageModel crpReceive = AppUser.Open<CarcassReceivePageModel>(bBatch);
			var ocLoading = crpReceive.BatchDetailList;
			AppUser.WaitFor(() => crpReceive.BatchDetailList != ocLoading); // scans wait for the page's load

			// (01) the product's GTIN, (11) production date, (3102) 85.40 kg, (21) kill number: bodies 0721 and 0722.
			string strDate = DateTime.Today.ToString("yyMMdd");
			foreach (string strKill in new[] { "1072110000", "1072210000" })
			{
				AppUser.Scan("0109300000000043" + "11" + strDate + "3102008540" + "21" + strKill);
				// The wait uses the body number inside the kill serial. For example, "1072110000"
				// gives Substring(1, 4) = "0721", which becomes "721" once the leading zeros are
				// trimmed.
				AppUser.WaitFor(() => crpReceive.BatchDetailList.Any(d => d.BodyNo.ToString() == strKill.Substring(1, 4).TrimStart('0')), 20);
			}

			Assert.Empty(AndroidDevice.AlertsShown);
			// Both bodies must reach BatchDetails on the test's batch.
			Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [BatchDetails] WHERE [fldBatchID] = @ID", ("@ID", lngBatchID))));
		}

		[Fact]
		public void BatchTransfer_TwoCartonsOntoTheChosenBatch_NotWithoutABatch()
		{
			long lngBatchID = NewBatch(7501);
			// ProductTraceble '1' makes BTR1 a traceable product.
			Scalar("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductActive]) VALUES ('BTR1', '930000000028', 'Beef chuck', 1); INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('BTR1', '1')");
			// Each label is the GTIN, then 12.50 kg under AI 3102, then AI 21 with the new
			// transaction's identity as its serial, which points each label at its own carton row.
			string[] astrLabels = new[] { 0, 1 }.Select(i => "0109300000000286" + "3102001250" + "21" + Scalar("INSERT INTO [TRANSACTION] ([fldProductCode], [fldTransactionNetWeight], [fldTransactionSold], [fldTransactionDateTime], [fldTransactionPieces]) VALUES ('BTR1', 12.5, 0, GETDATE(), 1); SELECT SCOPE_IDENTITY();")).ToArray();
			AppUser.Login(m_sfFixture);
			BatchTransferPageModel btpTransfer = AppUser.Open<BatchTransferPageModel>();
			// This scan comes before any batch is picked, and the only result expected is the
			// error alert.
			AppUser.Scan(astrLabels[0]);
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);
			Assert.Equal("Error: Please select a batch!", Assert.Single(AndroidDevice.AlertsShown));

			Picker pkrBatch = AppUser.Page.FindByName<Picker>("pkrBatch");
			// Picks the batch through the picker itself, with the same object the page model's
			// BatchList holds.
			AppUser.OnMain(() => pkrBatch.SelectedItem = btpTransfer.BatchList.Single(b => b.BatchID == lngBatchID));
			foreach (string strLabel in astrLabels)
			{
				AppUser.Scan(strLabel);
				AppUser.Loaded();
			}

			// Still only the first alert, so neither carton scanned after picking the batch raised
			// an error.
			Assert.Single(AndroidDevice.AlertsShown);
			// Both cartons must now name the chosen batch.
			Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldProductCode] = 'BTR1' AND [fldBatchID] = @ID", ("@ID", lngBatchID))));
		}

		/// <summary>A bucket weighed at less than its tare books nothing.</summary>
		[Fact]
		public void Production_BucketWeighedUnderItsTare_BooksNothing()
		{
			// The config row gives tare 1 a value of 0.5 kg.
			Scalar("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductActive]) VALUES ('BKT1', '930000000035', 'Beef fat', 1); INSERT INTO [CONFIG] ([fldConfigKey], [fldConfigValue]) VALUES ('BoningRoomTare1', '0.5')");
			// The pallet row stands as bucket 1 for BKT1, with 10 kg. The wait below looks for it
			// by this identity.
			long lngBucket = Convert.ToInt64(Scalar("INSERT INTO [PALLET] ([fldPalletQuantity], [fldPalletWeight], [fldPalletDateTime], [fldPalletNote], [fldPalletProductCode]) VALUES (1, 10, GETDATE(), 'Bucket 1', 'BKT1'); SELECT SCOPE_IDENTITY();"));
			AppUser.Login(m_sfFixture);
			ProductionPageModel ppmProduction = AppUser.Open<ProductionPageModel>();
			AppUser.WaitFor(() => ppmProduction.PalletList.Any(p => p.PalletID == lngBucket) && ppmProduction.SelectedTareWeight != null && !ppmProduction.IsBusy);

			ReceivingJobsTests.TapRow(AppUser.Page.FindByName<View>("lstPallets"), ppmProduction.PalletList.First(p => p.PalletID == lngBucket));
			AppUser.WaitFor(() => ppmProduction.IsPopup);
			Entry entWeight = null;
			AppUser.WaitFor(() => (entWeight = PageTests.Descendants(AppUser.Page).OfType<Entry>().FirstOrDefault()) != null);
			// 0.3 kg is less than the 0.5 kg tare, so the weight is rejected.
			AppUser.OnMain(() => entWeight.Text = "0.3");
			ReceivingJobsTests.Tap("Ok");
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0 && !ppmProduction.IsBusy);

			Assert.Equal("Alert: Weight is Invalid!", Assert.Single(AndroidDevice.AlertsShown));
			// Nothing is booked, so there is no transaction for BKT1.
			Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldProductCode] = 'BKT1'")));
		}

		/// <summary>Scans each label and waits until the screen has listed it and is done with it.</summary>
		static void ScanAll(BasePageModel bpmScreen, System.Collections.ICollection colRows, params string[] astrLabels)
		{
			foreach (string strLabel in astrLabels)
			{
				// Waits before each scan because the screen takes no scans while it is busy.
				AppUser.WaitFor(() => !bpmScreen.IsBusy); // the screen's loading takes no scans
				int intRows = colRows.Count;
				AppUser.Scan(strLabel);
				// Waits until the scan has added a row or raised an alert, and the screen is idle
				// again, for up to 20.
				AppUser.WaitFor(() => (colRows.Count > intRows || AndroidDevice.AlertsShown.Count > 0) && !bpmScreen.IsBusy, 20);
			}
		}

		[Fact]
		public void SubOp_TwoCartonsIntoMince_ThenRecalled()
		{
			DateTime dtStart = DateTime.Now;
			MyDeclaration.GetLevelFromSerialNo = true; // as the Settings page sets it: a carton's serial names its row
			Scalar("INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductActive]) VALUES ('TRIM1', '930000000011', 'Beef trim', 1); INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('TRIM1', '1')");
			Scalar("INSERT INTO [ProductType] ([fldProductTypeID], [fldProductTypeDescription], [fldProductTypeOrder], [fldProductTypeIsSubOp], [fldProductTypeActive]) VALUES (41, 'MINCE', 1, '1', 1)");
			// Two carton labels for GTIN 09300000000118, one at 12.50 kg with serial 8101 and one
			// at 13.00 kg with serial 8102. Each whole label is stored below as the external
			// serial of its transaction.
			string[] astrLabels = { "0109300000000118" + "3102001250" + "21" + "8101", "0109300000000118" + "3102001300" + "21" + "8102" };
			foreach (string strLabel in astrLabels)
				Scalar("INSERT INTO [TRANSACTION] ([fldProductCode], [fldProductEAN], [fldTransactionNetWeight], [fldTransactionSold], [fldExternalSerial], [fldTransactionExpiryDate], [fldTransactionDateTime], [fldTransactionPieces]) VALUES ('TRIM1', 930000000011, 12.5, 0, @Label, '2030-01-01', GETDATE(), 1)", ("@Label", strLabel));
			AppUser.Login(m_sfFixture);

			SubOpPageModel spmSubOp = AppUser.Open<SubOpPageModel>();
			AppUser.WaitFor(() => spmSubOp.ProductTypeList?.Count > 0);
			// Single requires exactly one picker after Distinct. A second picker would fail the
			// test here.
			Picker pkrType = PageTests.Descendants(AppUser.Page).OfType<Picker>().Distinct().Single();
			AppUser.OnMain(() => pkrType.SelectedItem = spmSubOp.ProductTypeList.Single(t => t.ProductTypeDescription == "MINCE"));
			ScanAll(spmSubOp, spmSubOp.SubOperationList, astrLabels);
			Assert.Empty(AndroidDevice.AlertsShown);
			// Both cartons go into sub-operations of type 41, and both transactions are marked as
			// sold.
			Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [SubOperation] WHERE [fldProductTypeID] = 41 AND [fldSubOperationProductCode] = 'TRIM1'")));
			Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldProductCode] = 'TRIM1' AND [fldTransactionSold] = 1")));

			// Leaves the sub-op screen off the main container's stack before the recall screen is
			// opened.
			AppUser.OnMain(() => AppUser.Main.Navigation.PopAsync());
			RecallSubOpPageModel rpmRecall = AppUser.Open<RecallSubOpPageModel>();
			ScanAll(rpmRecall, rpmRecall.SubOperationList, astrLabels[0]);
			ReceivingJobsTests.Tap("Serial"); // the second carton by its serial, typed in the Serial popup
			// Picks the entry that has no placeholder. This test expects that to be the Serial
			// popup's entry.
			Entry entSerial = PageTests.Descendants(AppUser.Page).OfType<Entry>().First(e => e.Placeholder == null);
			// Types the transaction ID of the second label's row, not the label itself.
			AppUser.OnMain(() => entSerial.Text = Scalar("SELECT [fldTransactionID] FROM [TRANSACTION] WHERE [fldExternalSerial] = @Label", ("@Label", astrLabels[1])).ToString());
			// Restricts the tap to the Ok button that has no command.
			ReceivingJobsTests.Tap("Ok", b => b.Command == null);
			AppUser.WaitFor(() => (rpmRecall.SubOperationList.Count == 2 || AndroidDevice.AlertsShown.Count > 0) && !rpmRecall.IsBusy, 20);
			Assert.Empty(AndroidDevice.AlertsShown);
			// After both recalls, no sub-operation remains for TRIM1. Both rows appear in
			// SubOperationDeleted with a date no earlier than the test's start, and neither
			// transaction stays sold.
			Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [SubOperation] WHERE [fldSubOperationProductCode] = 'TRIM1'")));
			Assert.Equal(2L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [SubOperationDeleted] WHERE [fldSubOperationProductCode] = 'TRIM1' AND [fldSubOperationDeletedDate] >= @Start", ("@Start", dtStart))));
			Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM [TRANSACTION] WHERE [fldProductCode] = 'TRIM1' AND [fldTransactionSold] = 1")));
		}
	}
}
