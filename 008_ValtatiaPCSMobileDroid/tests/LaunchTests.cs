using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Android.StandIn;
using Valtatia.PCS.Mobile.Droid.Host;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Droid.Tests
{
	/// <summary>
	/// The app started as the launcher does, through the host example: a settings backup in the launch
	/// intent (BACK_UP_SETTINGS) points it at the SQL Server stand-in (VALTATIA_SQL_SERVER).
	/// </summary>
	public class LaunchTests
	{
		private static readonly string ms_strFolder = Path.Combine(Path.GetTempPath(), "valtatia-008-tests-" + Environment.ProcessId);
		private static readonly string ms_strConnection;
		private static readonly DroidHost ms_dhHost = new DroidHost();

		/// <summary>The one app of the process (JobTests log in on it and out again).</summary>
		internal static DroidHost Host => ms_dhHost;

		static LaunchTests()
		{
			string strServer = Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER") ?? "127.0.0.1,14330";
			ms_strConnection = "Data Source=" + strServer + ";Initial Catalog=PCSDroid_Test;User ID=sa;Password=Valtatia1;Connect Timeout=5;";
			// The databases from 006's schema scripts, with the rows the start's download brings to the cache.
			Process.Start("bash", new[] { Path.Combine(AppContext.BaseDirectory, "Schema", "create-databases.sh"), strServer, "PCSDroid_Test", "SMSDroid_Test" }).WaitForExit();
			Sql("INSERT INTO [OPERATOR] ([fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive]) VALUES (12, 'ANNA', 'pw12', '0', 1); "
				+ "INSERT INTO [TRANSACTIONSTATE] ([fldTransactionStateDescription], [fldTransactionStateActive]) VALUES ('Stock', 1), ('Sold', 1); "
				+ "SET IDENTITY_INSERT [PalletLocation] ON; INSERT INTO [PalletLocation] ([fldPalletLocationID], [fldPalletLocationDescription], [fldPalletLocationLabel], [fldPalletLocationActive]) VALUES (1, 'STOCK', 'STK', 1), (2, 'CHILLER 2', 'CH2', 1), (9, 'Transit', 'TR', 1); SET IDENTITY_INSERT [PalletLocation] OFF; "
				+ "INSERT INTO [StockTakeLocation] VALUES (1, 'FREEZER'), (2, 'DESPATCH'), (9, 'TRANSIT'); "
				+ "INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive]) VALUES ('LAMB1', '931000000001', 'Lamb leg', 'L1', 1), ('LAMB2', '931000000002', 'Lamb rack', 'L2', 1), ('BEEF1', '930000000002', 'Beef rump', 'B1', 1); "
				+ "INSERT INTO [ProductAdditional] ([ProductCode], [ProductTraceble]) VALUES ('LAMB1', '1')");
			Sql("INSERT INTO [Product] ([ProductPLUCode], [ProductEANBarcode], [ProductDescription], [ProductPrice], [ProductTypeOrder], [ProductInactive]) VALUES ('LAMB1', '931000000001', 'Lamb leg', 12, 1, 0), ('BEEF1', '930000000002', 'Beef rump', 14, 1, 0)", "SMSDroid_Test");
			AndroidDevice.Root = Path.Combine(ms_strFolder, "device");
			// The test device: a Zebra with its scanner library (EMDK), so the app opens its hardware scanner.
			File.WriteAllText(Path.Combine(AndroidDevice.Root, "AndroidDevice.settings"), "SharedLibraries=com.symbol.emdk\n");
			ms_dhHost.Start(null, "{\"SQLConnectionString\":\"" + ms_strConnection + "\",\"SQLSMSConnectionString\":\"" + ms_strConnection.Replace("PCSDroid_Test", "SMSDroid_Test") + "\"}");
		}

		/// <summary>Runs a statement on the PCS database (or the one named); returns the first value it selects.</summary>
		internal static object Sql(string strSql, string strDatabase = "PCSDroid_Test")
		{
			using (var scConnection = new System.Data.SqlClient.SqlConnection(ms_strConnection.Replace("PCSDroid_Test", strDatabase)))
			using (var scCommand = new System.Data.SqlClient.SqlCommand(strSql, scConnection))
			{
				scConnection.Open();
				return scCommand.ExecuteScalar();
			}
		}

		internal static Page CurrentPage()
		{
			Page pPage = null;
			AndroidDevice.InvokeOnMainThread(() => pPage = DroidHost.CurrentPage);
			return pPage;
		}

		[Fact]
		public void BackUpSettingsSentToTheLauncher_ReachTheApp()
		{
			Assert.Equal(ms_strConnection, AppSettings.Instance.SQLConnectionString);
			Assert.Equal(ms_strConnection, MyDeclaration.SQLConnectionString);
		}

		/// <summary>Waits for the logon page; with an empty cache the download page comes first and is closed once it has finished.</summary>
		internal static void WaitForLogon()
		{
			Stopwatch swWait = Stopwatch.StartNew();
			while (swWait.Elapsed < TimeSpan.FromSeconds(90) && CurrentPage()?.GetType().Name != "LogonPage")
			{
				if (CurrentPage()?.GetType().Name == "DownloadPage")
					ms_dhHost.Execute("tap Close");
				Thread.Sleep(500);
			}
		}

		[Fact]
		public void Start_ReachesTheLogonPage_WithLoginClosedByTheRefusedLicence()
		{
			WaitForLogon();

			Page pPage = CurrentPage();
			Assert.Equal("LogonPage", pPage?.GetType().Name);
			string strPage = ms_dhHost.DescribePage();
			Assert.Contains("Button \"Login\" [disabled]", strPage);
		}
	}
}
