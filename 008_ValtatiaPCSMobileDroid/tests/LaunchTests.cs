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

		static LaunchTests()
		{
			string strServer = Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER") ?? "127.0.0.1,14330";
			ms_strConnection = "Data Source=" + strServer + ";Initial Catalog=PCSDroid_Test;User ID=sa;Password=Valtatia1;Connect Timeout=5;";
			AndroidDevice.Root = Path.Combine(ms_strFolder, "device");
			ms_dhHost.Start(null, "{\"SQLConnectionString\":\"" + ms_strConnection + "\",\"SQLSMSConnectionString\":\"" + ms_strConnection.Replace("PCSDroid_Test", "SMSDroid_Test") + "\"}");
		}

		private static Page CurrentPage()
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

		[Fact]
		public void Start_ReachesTheLogonPage_WithLoginClosedByTheRefusedLicence()
		{
			// With an empty cache the download page comes first; it is closed once it has finished.
			Stopwatch swWait = Stopwatch.StartNew();
			while (swWait.Elapsed < TimeSpan.FromSeconds(90) && CurrentPage()?.GetType().Name != "LogonPage")
			{
				if (CurrentPage()?.GetType().Name == "DownloadPage")
					ms_dhHost.Execute("tap Close");
				Thread.Sleep(500);
			}

			Page pPage = CurrentPage();
			Assert.Equal("LogonPage", pPage?.GetType().Name);
			string strPage = ms_dhHost.DescribePage();
			Assert.Contains("Button \"Login\" [disabled]", strPage);
		}
	}
}
