/*
 * Exercises the self-update client against an UpdateServer that runs over a new folder for each
 * test. Release writes seeded random bytes as the APK for the device's package and a given
 * version, and UpdateManager or an UpdateClient fetches it from the server's AndroidUrl. The
 * installed version code is set to 5 once for the process, so only releases above 5 count as
 * updates. Installing writes the APK under files/updates and starts an install intent, which tests
 * read back from AndroidDevice.StartedActivities. The page tests build UpdateUIPage on the main
 * thread and poll its status label.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Android.Content;
using Android.StandIn;
using Valtatia.Stubs.UpdateServer;
using Xamarin.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Valtatia.AndroidUpdate.Tests
{
	/// <summary>
	/// The self-update client against the update server stand-in: the installed app is the device
	/// stand-in's package at version code 1; the server folder holds the released APKs.
	/// </summary>
	public class UpdateManagerTests : IDisposable
	{
		private static readonly string ms_strFolder = Path.Combine(Path.GetTempPath(), "valtatia-012-tests-" + Environment.ProcessId);
		private static readonly Android.App.Activity ms_actActivity;

		private readonly UpdateServer m_usServer;

		static UpdateManagerTests()
		{
			// The logger writes to ApplicationData: keep it in the test folder.
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ms_strFolder);
			AndroidDevice.Root = Path.Combine(ms_strFolder, "device");
			// The installed version every check compares against: a release of 6 is newer, a
			// release of 5 is not.
			AndroidDevice.SetSetting("VersionCode", "5");
			ms_actActivity = new Android.App.Activity();
			// Forms is initialised with the same activity that UpdateManager.Init receives, and
			// before Init is called.
			global::Xamarin.Forms.Forms.Init(ms_actActivity, null);
			UpdateManager.Init(ms_actActivity, false);
		}

		public UpdateManagerTests()
		{
			// A new GUID-named root per test keeps other tests' releases out, so the "no APK
			// released" test really sees an empty server.
			string strServerRoot = Path.Combine(ms_strFolder, "server-" + Guid.NewGuid().ToString("N"));
			m_usServer = new UpdateServer(strServerRoot);
			m_usServer.Start();
			UpdateManager.UpdateUrlOverride = m_usServer.AndroidUrl;
			// The list is cleared under a lock on itself, because later assertions expect exactly
			// the activities started by this test.
			lock (AndroidDevice.StartedActivities)
				AndroidDevice.StartedActivities.Clear();
		}

		public void Dispose()
		{
			UpdateManager.UpdateUrlOverride = null;
			m_usServer.Dispose();
		}

		/// <summary>Puts a released APK of the app in the server folder.</summary>
		private byte[] Release(long lngVersion, int intSize)
		{
			byte[] abytApk = new byte[intSize];
			// Seeding Random with the version makes the content repeatable: Release(6, 100) always
			// yields the same 100 bytes.
			new Random((int)lngVersion).NextBytes(abytApk);
			string strPath = m_usServer.ApkPath(AndroidDevice.PackageName, lngVersion);
			Directory.CreateDirectory(Path.GetDirectoryName(strPath));
			File.WriteAllBytes(strPath, abytApk);
			return abytApk;
		}

		[Theory]
		[InlineData(6, true)]
		[InlineData(5, false)]
		public async Task CheckForUpdatesSeesOnlyANewerVersion(long lngReleased, bool blnExpected)
		{
			Release(lngReleased, 100);

			bool blnAvailable = await UpdateManager.CheckForUpdates();

			Assert.Equal(blnExpected, blnAvailable);
			// The check's result is also kept in UpdateManager.IsUpdateAvailable.
			Assert.Equal(blnExpected, UpdateManager.IsUpdateAvailable);
		}

		[Fact]
		public async Task CheckForUpdatesIsFalseWhenTheServerIsDown()
		{
			Release(6, 100);
			// The server is stopped after the release is written. The check cannot connect and has
			// to return false rather than throw.
			m_usServer.Dispose();

			Assert.False(await UpdateManager.CheckForUpdates());
		}

		[Fact]
		public async Task DownloadReportsProgressAgainstTheApkSize()
		{
			byte[] abytApk = Release(6, 300000);
			// A separate UpdateClient gets its own URL override, so this test does not go through
			// UpdateManager's shared state.
			var ucClient = new UpdateClient { UpdateUrlOverride = m_usServer.AndroidUrl };
			var lstProgress = new System.Collections.Generic.List<UpdateClient.DownloadProgressEventArgs>();
			ucClient.DownloadProgress += (s, e) => lstProgress.Add(e);

			byte[] abytDownloaded = await ucClient.DownloadUpdate(AndroidDevice.PackageName);

			Assert.Equal(abytApk, abytDownloaded);
			Assert.NotEmpty(lstProgress);
			// The first progress report is at 0, and every report carries the full APK length as
			// its total.
			Assert.Equal(0, lstProgress[0].Progress);
			Assert.All(lstProgress, e => Assert.Equal(abytApk.Length, e.Total));
		}

		[Fact]
		public async Task InstallUpdateWritesTheApkAndStartsThePackageInstaller()
		{
			byte[] abytApk = Release(7, 5000);

			string strResult = await UpdateManager.InstallUpdate(abytApk);

			// An empty string means the install started without an error text.
			Assert.Equal("", strResult);
			string strApk = Path.Combine(AndroidDevice.DataDir, "files", "updates", "update.apk");
			Assert.Equal(abytApk, File.ReadAllBytes(strApk));
			Intent intentInstall = AndroidDevice.StartedActivities.Single();
			Assert.Equal(Intent.ActionInstallPackage, intentInstall.Action);
			Assert.Equal("content://" + AndroidDevice.PackageName + ".AndroidUpdate.fileprovider/update.apk", intentInstall.Data.ToString());
			Assert.Equal(ActivityFlags.GrantReadUriPermission, intentInstall.Flags);
		}

		/// <summary>Waits until the page's status label shows a final text.</summary>
		private static async Task<string> FinalStatus(UpdateUIPage uipPage)
		{
			// Polls up to 200 times with 50 ms pauses, about ten seconds in all, and returns null
			// if no final text appears.
			for (int i = 0; i < 200; i++)
			{
				string strStatus = null;
				// Reads the page on the main thread. The status counts as final only once the
				// page's single Button is enabled; the last Label in its Grid then holds the text.
				AndroidDevice.InvokeOnMainThread(() =>
				{
					Button butReturn = ((StackLayout)uipPage.Content).Children.OfType<Button>().Single();
					if (butReturn.IsEnabled)
						strStatus = ((StackLayout)uipPage.Content).Children.OfType<Grid>().Single().Children.OfType<Label>().Last().Text;
				});
				if (strStatus != null)
					return strStatus;
				await Task.Delay(50);
			}
			return null;
		}

		[Fact]
		public async Task UpdatePageDownloadsAndInstallsTheNewestVersion()
		{
			Release(6, 1000);
			// Two releases, 6 and 8; the page must choose 8, whose bytes are then compared with
			// update.apk.
			byte[] abytNewest = Release(8, 200000);

			UpdateUIPage uipPage = null;
			// The page is only constructed here. No other call starts the check, the download or
			// the install.
			AndroidDevice.InvokeOnMainThread(() => uipPage = new UpdateUIPage());

			Assert.Equal("Success, app should now close", await FinalStatus(uipPage));
			Assert.Equal(abytNewest, File.ReadAllBytes(Path.Combine(AndroidDevice.DataDir, "files", "updates", "update.apk")));
			Assert.Equal(Intent.ActionInstallPackage, AndroidDevice.StartedActivities.Single().Action);
		}

		[Fact]
		public async Task UpdatePageReportsFailureWhenNoApkIsReleased()
		{
			UpdateUIPage uipPage = null;
			AndroidDevice.InvokeOnMainThread(() => uipPage = new UpdateUIPage());

			Assert.StartsWith("Update failed! Please try again.", await FinalStatus(uipPage));
			// A failed update starts no install activity.
			Assert.Empty(AndroidDevice.StartedActivities);
		}
	}
}
