/*
 * Checks the logger against files in its data folder, which is ApplicationData redirected through
 * XDG_CONFIG_HOME to a temp folder for this process. Lines go to log1.log, which moves to log2.log
 * once it reaches its size limit. Log.Init moves the session's log aside for GetLastLog; when
 * exception.flag holds 1, Init also uploads the log to the server's logs folder for the package
 * and writes 0. All tests share the folder, so the constructor deletes its files before each test
 * and Dispose clears the upload URL override.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using Android.StandIn;
using Valtatia.Stubs.UpdateServer;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Valtatia.AndroidUpdate.Logging.Tests
{
	/// <summary>
	/// The app's log files in its data folder (ApplicationData, pointed at a temp folder through
	/// XDG_CONFIG_HOME) and the crash log upload to the update server stand-in.
	/// </summary>
	public class LogTests : IDisposable
	{
		private static readonly string ms_strDataFolder = Path.Combine(Path.GetTempPath(), "valtatia-013-tests-" + Environment.ProcessId);

		static LogTests()
		{
			Directory.CreateDirectory(ms_strDataFolder);
			// Set before Log is first used, since .NET on Linux resolves ApplicationData from
			// XDG_CONFIG_HOME.
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ms_strDataFolder);
			AndroidDevice.Root = Path.Combine(ms_strDataFolder, "device");
			global::Xamarin.Forms.Forms.Init(Android.App.Application.Context, null);
		}

		public LogTests()
		{
			// Only top-level files are deleted, so log1.log, log2.log and exception.flag go. The
			// server folders in subdirectories stay.
			foreach (string strFile in Directory.GetFiles(ms_strDataFolder))
				File.Delete(strFile);
		}

		public void Dispose()
		{
			Log.UploadUrlOverride = null;
		}

		private static string DataFile(string strName) => Path.Combine(ms_strDataFolder, strName);

		[Fact]
		public void LogLinesAreWrittenWithTimeAndLevel()
		{
			Log.Info("Pallet 12 built");
			Log.Error("Printer offline");

			// Lines end in CRLF; splitting on it and dropping empty entries leaves exactly the two
			// written lines.
			string[] astrLines = File.ReadAllText(DataFile("log1.log")).Split("\r\n", StringSplitOptions.RemoveEmptyEntries);
			Assert.Equal(2, astrLines.Length);
			Assert.Matches(new Regex(@"^\d{4}/\d{2}/\d{2} \d{2}:\d{2}:\d{2}\.\d{3} [+-]\d{2}:\d{2} I Pallet 12 built$"), astrLines[0]);
			Assert.EndsWith(" E Printer offline", astrLines[1]);
			Assert.Equal(File.ReadAllText(DataFile("log1.log")), Log.GetCurrentLog());
		}

		[Fact]
		public void LogRotatesToSecondFileAtItsSizeLimit()
		{
			// 1,048,576 single-byte characters (1 MiB) leave log1.log at the size where the next
			// write rotates it.
			string strOld = new string('x', 1048576);
			File.WriteAllText(DataFile("log1.log"), strOld);

			Log.Warning("after rotation");

			Assert.Equal(strOld, File.ReadAllText(DataFile("log2.log")));
			Assert.EndsWith(" W after rotation\r\n", File.ReadAllText(DataFile("log1.log")));
			// No 'x' after the first 30 characters shows that the old content left log1.log; the
			// new file holds only the new timestamped line.
			Assert.DoesNotContain("x", File.ReadAllText(DataFile("log1.log")).Substring(30));
			// The older file comes first in the current log.
			Assert.StartsWith(strOld, Log.GetCurrentLog());
		}

		[Fact]
		public void InitMovesThisSessionsLogToLastSession()
		{
			Log.Info("first run");

			Log.Init();

			// Init takes log1.log away. Its text then comes back through GetLastLog, and the
			// current log is empty.
			Assert.False(File.Exists(DataFile("log1.log")));
			Assert.Contains("I first run", Log.GetLastLog());
			Assert.Equal("", Log.GetCurrentLog());
		}

		[Fact]
		public void CrashIsLoggedFlaggedAndUploadedOnNextStart()
		{
			using (var usServer = new UpdateServer(Path.Combine(ms_strDataFolder, "server")))
			{
				usServer.Start();
				Log.UploadUrlOverride = usServer.AndroidUrl;
				Log.Info("before the crash");

				// The runtime hands an unhandled exception to the handler Init hooked up.
				MethodInfo miHandler = typeof(Log).Assembly.GetType("Valtatia.AndroidUpdate.Logging.LoggerImplementation")
					.GetMethod("HandleUncaughtExceptions", BindingFlags.NonPublic | BindingFlags.Static);
				// The handler is static and non-public, so it is reached by reflection. It is
				// given a null sender and an exception marked as terminating.
				miHandler.Invoke(null, new object[] { null, new UnhandledExceptionEventArgs(new InvalidOperationException("Scale not answering"), true) });

				Assert.Contains(" F !!! EXCEPTION: InvalidOperationException: Scale not answering", Log.GetCurrentLog());
				// A single byte 1 marks that the session ended in a crash.
				Assert.Equal(new byte[] { 1 }, File.ReadAllBytes(DataFile("exception.flag")));

				// Next start: the flagged crash log is uploaded, the flag cleared.
				Log.Init();

				string strLogs = Path.Combine(usServer.Root, "logs", AndroidDevice.PackageName);
				// Checking that the folder exists first makes a missing upload fail on
				// Assert.Single rather than with DirectoryNotFoundException.
				string[] astrUploads = Directory.Exists(strLogs) ? Directory.GetFiles(strLogs) : new string[0];
				Assert.Single(astrUploads);
				string strUpload = File.ReadAllText(astrUploads[0]);
				Assert.Contains("\"PackageCode\":\"" + AndroidDevice.PackageName + "\"", strUpload);
				Assert.Contains("\"VersionCode\":\"" + AndroidDevice.VersionCode + "\"", strUpload);
				// DeviceType is the manufacturer, a space, the model, then " (Android Phone)".
				Assert.Contains("\"DeviceType\":\"" + AndroidDevice.Manufacturer + " " + AndroidDevice.Model + " (Android Phone)\"", strUpload);
				Assert.Contains("I before the crash", strUpload);
				Assert.Contains("Scale not answering", strUpload);
				// The upload resets the flag to a single 0 byte, so the next Init sends nothing.
				Assert.Equal(new byte[] { 0 }, File.ReadAllBytes(DataFile("exception.flag")));
			}
		}

		[Fact]
		public void NoUploadOnStartWithoutACrash()
		{
			using (var usServer = new UpdateServer(Path.Combine(ms_strDataFolder, "server2")))
			{
				usServer.Start();
				Log.UploadUrlOverride = usServer.AndroidUrl;

				Log.Init();

				// With no flag present (the constructor deleted it), Init sends nothing, so the
				// server never creates its logs folder.
				Assert.False(Directory.Exists(Path.Combine(usServer.Root, "logs")));
			}
		}

		[Fact]
		public void UploadLogSendsAttachments()
		{
			using (var usServer = new UpdateServer(Path.Combine(ms_strDataFolder, "server3")))
			{
				usServer.Start();
				Log.UploadUrlOverride = usServer.AndroidUrl;

				Log.UploadLog(new[] { new LogAttachment("settings.txt", new byte[] { 65, 66, 67 }) });

				string strUpload = File.ReadAllText(Directory.GetFiles(Path.Combine(usServer.Root, "logs", AndroidDevice.PackageName))[0]);
				// Attachments go out as a JSON array of FileName and Data objects, with Data as a
				// text encoding of the bytes 65, 66, 67.
				Assert.Contains("\"Attachments\":[{\"FileName\":\"settings.txt\",\"Data\":\"QUJD\"}]", strUpload);
			}
		}
	}
}
