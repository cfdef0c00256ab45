/*
 * Android logger that records uncaught exceptions and uploads logs. PlatformInit subscribes to the
 * app domain's unhandled-exception event. The handler writes the exception as F-level lines
 * through Log.WriteLocalLog and sets a one-byte flag file. On the next start a set flag triggers
 * PlatformUploadLog, which posts the package name, version code, device description, combined log
 * and attachments as JSON to API/Logs under the upload base. The flag is cleared after every
 * upload attempt that gets past the package lookup, whether or not the post succeeded.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace Valtatia.AndroidUpdate.Logging {
    internal class LoggerImplementation : ILogger {
        /// <summary>
        /// The base must end with '/' so that the relative "API/Logs" is appended instead of
        /// replacing its last path segment.
        /// </summary>
        private const string LOG_UPLOAD_ROOT = "https://updates.example/Android/";

        /// <summary>
        /// Flag file in the log folder; a nonzero first byte means the last session ended with an
        /// uncaught exception.
        /// </summary>
        private const string LOG_FILE_EXCEPTION = "exception.flag";

        /// <summary>
        /// Runs from Log.Init before the logs are cycled, so an upload here sends the crashed
        /// session's lines as the current log.
        /// </summary>
        public void PlatformInit () {
            // register for uncaught Android exceptions
            AppDomain.CurrentDomain.UnhandledException += HandleUncaughtExceptions;
            // if there was a previous uncaught Android exception, upload the log
            if (ExceptionFlag) PlatformUploadLog(null);
        }

        private static bool ExceptionFlag {
            get {
                try {
                    // OpenOrCreate makes an empty file on first run, which reads as false; any I/O
                    // error also yields false.
                    using (FileStream fs = new FileStream(Path.Combine(Log.LogPath, LOG_FILE_EXCEPTION), FileMode.OpenOrCreate, FileAccess.Read, FileShare.Read))
                        return (fs.Length > 0) && (fs.ReadByte() != 0);
                }
                catch { }
                return false;
            }
            set {
                try {
                    // FileMode.Create truncates the file, so a successful set leaves exactly one
                    // byte; errors are ignored.
                    using (FileStream fs = new FileStream(Path.Combine(Log.LogPath, LOG_FILE_EXCEPTION), FileMode.Create, FileAccess.Write, FileShare.Read))
                        if (value) fs.Write(new byte[]{1}, 0, 1);
                        else fs.Write(new byte[]{0}, 0, 1);
                }
                catch { }
            }
        }

        private static void HandleUncaughtExceptions (object sender, UnhandledExceptionEventArgs e) {
            // do our best to log the exception
            System.Exception lException = e.ExceptionObject as System.Exception;
            // Tries the .NET exception first, then a Java exception, and otherwise records only
            // the object's type name.
            Java.Lang.Exception lNativeException = e.ExceptionObject as Java.Lang.Exception;
            StringBuilder lsbException = new StringBuilder();
            if (lException != null) {
                lsbException.AppendLine("!!! EXCEPTION: " + lException.GetType().Name + ": " + lException.Message);
                if (lException.StackTrace != null) {
                    lsbException.AppendLine("Stack trace:");
                    lsbException.AppendLine(lException.StackTrace);
                }
            }
            else if (lNativeException != null) {
                lsbException.AppendLine("!!! EXCEPTION: " + lNativeException.GetType().Name + ": " + lNativeException.Message);
                if (lNativeException.StackTrace != null) {
                    lsbException.AppendLine("Stack trace:");
                    lsbException.AppendLine(lNativeException.StackTrace);
                }
            }
            else lsbException.AppendLine("!!! EXCEPTION: " + e.ExceptionObject.GetType().Name);
            // Splits the text into lines so each gets its own timestamp and F level. Any \r is
            // stripped because WriteLocalLog adds its own \r\n ending.
            foreach (string strLine in lsbException.ToString().Split(new[]{'\n'}, StringSplitOptions.RemoveEmptyEntries))
                Log.WriteLocalLog("F", strLine.Replace("\r", ""));

            // flag the exception
            ExceptionFlag = true;

            // don't indicate handled because that prevents Android from reporting the crash
        }

        /// <summary>
        /// Shape of the JSON upload body; each property name becomes a JSON key.
        /// </summary>
        private class AppLog {
            public string PackageCode { get; set; }
            public string VersionCode { get; set; }
            public string DeviceType { get; set; }
            public string LogText { get; set; }
            /// <summary>
            /// Get-only list, still serialized by Json.NET with the other properties.
            /// </summary>
            public List<LogAttachment> Attachments { get; } = new List<LogAttachment>();
        }

        public void PlatformUploadLog (LogAttachment[] alaAttachments) {
            // This lookup sits outside the try, so a failure here propagates and the exception
            // flag stays set.
            var lPackageInfo = Android.App.Application.Context.PackageManager.GetPackageInfo(Android.App.Application.Context.PackageName, 0);
            try {
                // package everything up
                AppLog lsLog = new AppLog();
                lsLog.PackageCode = Android.App.Application.Context.PackageName;
                lsLog.VersionCode = AndroidX.Core.Content.PM.PackageInfoCompat.GetLongVersionCode(lPackageInfo).ToString();
                // Produces text such as "manufacturer model (platform idiom)" built from the
                // Android build fields and Xamarin.Forms device info.
                lsLog.DeviceType = Android.OS.Build.Manufacturer + " " + Android.OS.Build.Model + " (" + Xamarin.Forms.Device.RuntimePlatform + " " + Xamarin.Forms.Device.Idiom + ")";
                lsLog.LogText = Log.GetCombinedLog();

                // A null or empty array leaves Attachments as an empty list in the JSON.
                if ((alaAttachments != null) && (alaAttachments.Length > 0))
                    lsLog.Attachments.AddRange(alaAttachments);

                WebClient lcWC = new WebClient();
                byte[] lbyBuffer = System.Text.UTF8Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(lsLog));
                // The override replaces the default base; a base path ending in "Android/" yields
                // "Android/API/Logs" under it.
                Uri luUri = new Uri(new Uri(Log.UploadUrlOverride ?? LOG_UPLOAD_ROOT), "API/Logs");
                lcWC.Headers.Add("Content-Type", "application/json");
                // UploadData sends a synchronous POST and blocks the caller until the server
                // answers; any failure falls into the empty catch.
                lcWC.UploadData(luUri, lbyBuffer);
            }
            catch { }
            // Cleared even after a failed post, so one crash leads to at most one upload attempt
            // at startup.
            ExceptionFlag = false;
        }
    }
}
