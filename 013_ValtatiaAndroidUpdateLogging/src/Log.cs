/*
 * Writes timestamped, level-tagged lines to a rolling pair of files in the application data
 * folder, and lets a platform logger set itself up and upload them. Each write appends to log1.log
 * until that file reaches 1 MiB; then log1 replaces log2, any older log2 is dropped, and a fresh
 * log1 starts. Init runs the platform setup, then folds the previous session's two files into
 * lastsession.log and deletes them, so Init should run before the session's first write. One
 * static lock serializes all file access, and reads put log2 before log1 so the oldest text comes
 * first.
 */
using System;
using System.IO;
using System.Threading;
using Newtonsoft.Json;

namespace Valtatia.AndroidUpdate.Logging {
    /// <summary>
    /// Cross platform Log implemenations
    /// </summary>
    public class Log {
        /// <summary>
        /// log1 is the active file and log2 the rolled-over older one; readers join log2's text
        /// before log1's.
        /// </summary>
        const string LOG_FILE_PATH1 = "log1.log";
        const string LOG_FILE_PATH2 = "log2.log";
        const string LOG_FILE_LAST = "lastsession.log";
        /// <summary>
        /// 1048576 bytes is 1 MiB; log1 is rolled when its size already reaches this before a
        /// write.
        /// </summary>
        const int LOG_FILE_MAX_SIZE = 1048576;

        /// <summary>
        /// With PublicationOnly, concurrent first accesses may each run the factory, but only one
        /// result is kept and shared by all callers.
        /// </summary>
        static Lazy<ILogger> ms_lImplementation = new Lazy<ILogger>(() => CreateLoggerImplementation(), System.Threading.LazyThreadSafetyMode.PublicationOnly);

        /// <summary>
        /// Held by every read, rotation and write of the log files, so threads cannot interleave a
        /// rotation with an append or a read.
        /// </summary>
        static object ms_objSyncRoot = new object();

        /// <summary>
        /// Returns the platform logger and throws NotImplementedException if the factory produced
        /// null.
        /// </summary>
        static ILogger LoggerInstance {
            get {
                var logger = ms_lImplementation.Value;
                if (logger == null) {
                    throw NotImplementedInReferenceAssembly();
                }
                return logger;
            }
        }

        static ILogger CreateLoggerImplementation() {
            return new LoggerImplementation();
        }

        static Exception NotImplementedInReferenceAssembly() {
            return
                new NotImplementedException(
                    "This functionality is not implemented in the portable version of this assembly.  You should reference the NuGet package from your main application project in order to reference the platform-specific implementation.");
        }

        /// <summary>
        /// Gets if the plugin is supported on the current platform.
        /// </summary>
        public static bool IsSupported {
            get {
                return ms_lImplementation.Value == null ? false : true;
            }
        }

        /// <summary>
        /// Log a debug statement
        /// </summary>
        /// <param name="strLine"></param>
        public static void Debug (string strLine) {
            // Each level method passes a one-letter code that follows the timestamp in the written
            // line, for example "timestamp D text".
            WriteLocalLog("D", strLine);
        }

        /// <summary>
        /// Log a verbose statement
        /// </summary>
        /// <param name="strLine"></param>
        public static void Verbose (string strLine) {
            WriteLocalLog("V", strLine);
        }

        /// <summary>
        /// Log an informational statement
        /// </summary>
        /// <param name="strLine"></param>
        public static void Info (string strLine) {
            WriteLocalLog("I", strLine);
        }

        /// <summary>
        /// Log a warning
        /// </summary>
        /// <param name="strLine"></param>
        public static void Warning (string strLine) {
            WriteLocalLog("W", strLine);
        }

        /// <summary>
        /// Log an error statement
        /// </summary>
        /// <param name="strLine"></param>
        public static void Error (string strLine) {
            WriteLocalLog("E", strLine);
        }

        public static void Init () {
            // Platform setup runs before cycling, so an upload it triggers still finds the
            // previous session's lines in the current-log files.
            if (IsSupported) LoggerInstance.PlatformInit();
            CycleLogs();
        }

        public static void UploadLog (LogAttachment[] alaAttachments) {
            // Does nothing when no platform logger exists; the attachments array, null included,
            // is passed on unchanged.
            if (IsSupported) LoggerInstance.PlatformUploadLog(alaAttachments);
        }

        /// <summary>
        /// Base URL of the log upload service (ending in '/'); null uses the built-in address.
        /// </summary>
        public static string UploadUrlOverride { get; set; }

        /// <summary>
        /// Folder holding the log files and the platform logger's flag file; it is resolved again
        /// on every access.
        /// </summary>
        internal static string LogPath => Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);

        public static string GetCombinedLog () {
            // GetLastLog returns null when there is no lastsession.log, and the concatenation
            // renders that as empty text.
            return "--- LAST LOG ---\r\n\r\n" + GetLastLog() + "\r\n--- THIS LOG ---\r\n\r\n" + GetCurrentLog();
        }

        /// <summary>
        /// Returns null rather than an empty string when no previous-session file exists.
        /// </summary>
        public static string GetLastLog () {
            string strPath = Path.Combine(LogPath, LOG_FILE_LAST);
            lock (ms_objSyncRoot) {
                if (File.Exists(strPath)) return File.ReadAllText(strPath);
            }
            return null;
        }

        /// <summary>
        /// Oldest text first: the rolled log2 comes before the active log1, and the result is an
        /// empty string when neither file exists.
        /// </summary>
        public static string GetCurrentLog () {
            string strPath1 = Path.Combine(LogPath, LOG_FILE_PATH1);
            string strPath2 = Path.Combine(LogPath, LOG_FILE_PATH2);
            string strLog = String.Empty;
            lock (ms_objSyncRoot) {
                    if (File.Exists(strPath2)) strLog += File.ReadAllText(strPath2);
                    if (File.Exists(strPath1)) strLog += File.ReadAllText(strPath1);
            }
            return strLog;
        }

        /// <summary>
        /// Called only from Init. It overwrites lastsession.log with the prior session's text
        /// (empty if no files existed) and deletes both rolling files, so the new session starts
        /// from nothing.
        /// </summary>
        private static void CycleLogs () {
            string strPath1 = Path.Combine(LogPath, LOG_FILE_PATH1);
            string strPath2 = Path.Combine(LogPath, LOG_FILE_PATH2);
            string strPathLast = Path.Combine(LogPath, LOG_FILE_LAST);
            string strLog = String.Empty;
            lock (ms_objSyncRoot) {
                if (File.Exists(strPath2)) strLog += File.ReadAllText(strPath2);
                if (File.Exists(strPath1)) strLog += File.ReadAllText(strPath1);
                File.WriteAllText(strPathLast, strLog);
                if (File.Exists(strPath1)) File.Delete(strPath1);
                if (File.Exists(strPath2)) File.Delete(strPath2);
            }
        }

        /// <summary>
        /// Formats one line, rolls log1 first if it has reached the size limit, then writes. Any
        /// I/O error is swallowed, so logging never throws to callers. For example, if log1 is
        /// 1,048,600 bytes, log2 is deleted, log1 is renamed to log2, and the new log1 holds only
        /// this line.
        /// </summary>
        internal static void WriteLocalLog (string strLevel, string strLine) {
            lock (ms_objSyncRoot) {
                try {
                    // determine paths
                    string strPath1 = Path.Combine(LogPath, LOG_FILE_PATH1);
                    string strPath2 = Path.Combine(LogPath, LOG_FILE_PATH2);

                    // get the line to file
                    string strOutput = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss.fff zzz") + " " + strLevel + " " + strLine + "\r\n";

                    // If log1 is missing, the outer else creates it; this is the first write after
                    // Init or after the files were removed.
                    if (File.Exists(strPath1)) {
                        // open path 1 and write (fail silently - can't do anything anyway)
                        if (new FileInfo(strPath1).Length >= LOG_FILE_MAX_SIZE) {
                            // delete path 2 if it exists and move path 1 to path 2
                            if (File.Exists(strPath2)) File.Delete(strPath2);
                            // log2 must be deleted first, because File.Move throws when the
                            // destination already exists.
                            File.Move(strPath1, strPath2);

                            // write a new log file
                            using (FileStream fs = new FileStream(strPath1, FileMode.Create, FileAccess.Write, FileShare.Read))
                            using (StreamWriter sw = new StreamWriter(fs)) {
                                sw.Write(strOutput);
                                sw.Flush();
                            }
                        } else {
                            // Below the limit the line is appended, so a file can pass 1 MiB by
                            // one line before the next write rolls it.
                            using (FileStream fs = new FileStream(strPath1, FileMode.Append, FileAccess.Write, FileShare.Read))
                            using (StreamWriter sw = new StreamWriter(fs)) {
                                sw.Write(strOutput);
                                sw.Flush();
                            }
                        }
                    } else {
                        // open path 1 for writing
                        using (FileStream fs = new FileStream(strPath1, FileMode.Create, FileAccess.Write, FileShare.Read))
                        using (StreamWriter sw = new StreamWriter(fs)) {
                            sw.Write(strOutput);
                            sw.Flush();
                        }
                    }
                }
                catch (Exception) { }
            }
        }
    }
}
