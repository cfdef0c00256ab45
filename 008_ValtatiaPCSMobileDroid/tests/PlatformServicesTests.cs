/*
 * Checks the Android head's platform services as shared code obtains them, through
 * DependencyService.Get on their interfaces. Files land under
 * AndroidDevice.ExternalStorage/Download, and each test asserts on the file system or on state the
 * device model records. The tests rely on the app having been started once by LaunchTests before
 * any service is looked up.
 */
using System;
using System.IO;
using Android.StandIn;
using Valtatia.PCS.Mobile.Interfaces;
using Xamarin.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Valtatia.PCS.Mobile.Droid.Tests
{
	/// <summary>
	/// The Android head's platform services as 005 reaches them: through Forms' DependencyService, on the
	/// device stand-in (its storage in a temp folder).
	/// </summary>
	public class PlatformServicesTests
	{
		/// <summary>
		/// Uses the same folder name as LaunchTests, so the backup source file sits next to that
		/// class's device root.
		/// </summary>
		private static readonly string ms_strFolder = Path.Combine(Path.GetTempPath(), "valtatia-008-tests-" + Environment.ProcessId);

		/// <summary>
		/// Reading LaunchTests.Host forces LaunchTests' static constructor to run. That constructor
		/// starts the app through DroidHost before any test here calls DependencyService.
		/// </summary>
		static PlatformServicesTests()
		{
			// As on the device: Forms first looks for services once the app's assemblies are loaded, here in
			// the process's one app (a Forms.Init before it left the scanner proxy of 014 unregistered).
			_ = LaunchTests.Host;
		}

		private static string Download(string strName)
		{
			return Path.Combine(AndroidDevice.ExternalStorage, "Download", strName);
		}

		[Fact]
		public void DeviceInfo_GivesTheDevicesAndroidIdAndModel()
		{
			// App.OnStart's first call (SetDeviceID).
			IDeviceInfo idiInfo = DependencyService.Get<IDeviceInfo>();

			Assert.NotNull(idiInfo);
			Assert.Equal(AndroidDevice.AndroidId, idiInfo.GetDeviceID());
			Assert.Equal(AndroidDevice.Model, idiInfo.GetDeviceModel());
		}

		[Fact]
		public void AndroidMethods_WriteAppendAndReadFilesInDownload()
		{
			IAndroidMethods iamMethods = DependencyService.Get<IAndroidMethods>();
			// A fresh GUID in the name keeps files from earlier runs out of the append and read
			// checks.
			string strName = "report-" + Guid.NewGuid().ToString("N") + ".txt";

			string strPath = iamMethods.WriteToFile(strName, "first");
			// Appending adds no separator, so the file reads "first" followed by ",second".
			iamMethods.AppendToFile(strName, ",second");

			Assert.Equal(Download(strName), strPath);
			Assert.Equal("first,second", iamMethods.ReadFromFile(strName));
			// A second WriteToFile replaces the content rather than appending to it.
			iamMethods.WriteToFile(strName, "again");
			Assert.Equal("again", File.ReadAllText(strPath));
		}

		[Fact]
		public void AndroidMethods_DatabaseConnectionFileIsReadOnce()
		{
			IAndroidMethods iamMethods = DependencyService.Get<IAndroidMethods>();
			// The connection file is consumed: the first read returns its text and deletes it, so
			// the second read returns null.
			File.WriteAllText(Download("DatabaseConnection.txt"), "Data Source=127.0.0.1,14330");

			Assert.Equal("Data Source=127.0.0.1,14330", iamMethods.GetDatabaseConnectionFromFile());
			Assert.False(File.Exists(Download("DatabaseConnection.txt")));
			Assert.Null(iamMethods.GetDatabaseConnectionFromFile());
		}

		[Fact]
		public void BackUpSQLite_CopiesToDownloadAndReportsAFailureAsText()
		{
			IBackUpSQLite ibsBackUp = DependencyService.Get<IBackUpSQLite>();
			string strSource = Path.Combine(ms_strFolder, "PCSMobileDB.db3");
			File.WriteAllBytes(strSource, new byte[] { 1, 2, 3 });
			string strName = "PCSMobileDB_Backup-" + Guid.NewGuid().ToString("N") + ".db3";

			string strResult = ibsBackUp.BackUp(strSource, strName);
			// The second copy to the same name meets an existing file. It is reported as a
			// returned text starting "Failed: ", not as an exception.
			string strSecond = ibsBackUp.BackUp(strSource, strName);

			Assert.Equal(Download(strName), strResult);
			Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(strResult));
			Assert.StartsWith("Failed: ", strSecond);
		}

		[Fact]
		public void AudioManager_PlaysTheShippedSounds()
		{
			IAudioManager iamAudio = DependencyService.Get<IAudioManager>();
			// SoundsPlayed collects every sound played in the process, so it is emptied first and
			// then compared in call order.
			AndroidDevice.SoundsPlayed.Clear();

			iamAudio.EmitSuccess();
			iamAudio.EmitFailure();
			iamAudio.EmitAlert();

			Assert.Equal(new[] { "Success.wav", "Failure.wav", "Alert.wav" }, AndroidDevice.SoundsPlayed);
		}
	}
}
