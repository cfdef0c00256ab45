/*
 * Implements the app's Android platform services, registered with the Xamarin.Forms
 * DependencyService by the assembly attribute. The services close the app, copy files, and read,
 * write or append files in the Downloads folder under external storage. They also read a
 * connection file once and report the package version code and the device serial. Most file
 * helpers build their path as external storage root plus Downloads plus the given name and return
 * that full path. The class holds no state, so calls can come in any order.
 */
using System;
using System.IO;
using Android.App;
using Android.OS;
using Valtatia.PCS.Mobile.Interfaces;
using Xamarin.Forms;

[assembly: Dependency(typeof(Valtatia.PCS.Mobile.Droid.AndroidMethods))]

namespace Valtatia.PCS.Mobile.Droid
{
    public class AndroidMethods: IAndroidMethods
    {
        [Obsolete]
        public void CloseApp()
        {
            (Forms.Context as Activity).FinishAndRemoveTask();
            // FinishAndRemoveTask only finishes the activity and drops its task from the recents
            // list; killing our own process then ends the runtime as well, so no code after this
            // line runs.
            Android.OS.Process.KillProcess(Android.OS.Process.MyPid());
        }

        public void Copy(string fromFile, string toFile)
        {
            // Without the overwrite flag, File.Copy throws IOException when toFile already exists.
            System.IO.File.Copy(fromFile, toFile);
        }

       

        [Obsolete]
        public string WriteToFile(string strFileName, string strText)
        {
            string strExternalStoragePubDirectory = Android.OS.Environment.ExternalStorageDirectory.AbsolutePath;
            // Example: strFileName "log.txt" gives "<external root>/Download/log.txt"; the name
            // may also hold a subfolder that must already exist.
            string strFilename = Path.Combine(strExternalStoragePubDirectory, Android.OS.Environment.DirectoryDownloads, strFileName);

            // WriteAllText creates the file or replaces its whole content; the full path is
            // returned so the caller can find or share the file.
            File.WriteAllText(strFilename, strText);
            return strFilename;
        }

        [Obsolete]
        public string WriteBytesToFile(string strFileName, byte[] abtBytes)
        {
            string strExternalStoragePubDirectory = Android.OS.Environment.ExternalStorageDirectory.AbsolutePath;
            string strFilename = Path.Combine(strExternalStoragePubDirectory, Android.OS.Environment.DirectoryDownloads, strFileName);

            File.WriteAllBytes(strFilename, abtBytes);
            return strFilename;
        }

        public string ReadFromFile(string strFileName)
        {
            string strExternalStoragePubDirectory = Android.OS.Environment.ExternalStorageDirectory.AbsolutePath;
            string strFilename = Path.Combine(strExternalStoragePubDirectory, Android.OS.Environment.DirectoryDownloads, strFileName);

            // Throws FileNotFoundException when no file of that name exists in Downloads.
            return File.ReadAllText(strFilename);

        }


        public string AppendToFile(string strFileName, string strText)
        {
            string strExternalStoragePubDirectory = Android.OS.Environment.ExternalStorageDirectory.AbsolutePath;
            string strFilename = Path.Combine(strExternalStoragePubDirectory, Android.OS.Environment.DirectoryDownloads, strFileName);

            // AppendAllText creates the file when it is missing, so the first call acts like a
            // write.
            File.AppendAllText(strFilename, strText);
            return strFilename;
        }

        [Obsolete]
        public string GetDatabaseConnectionFromFile()
        {
            // Null means either that no file was present or that reading failed.
            string strReturn = null;
            try
            {
                string strExternalStoragePubDirectory = Android.OS.Environment.GetExternalStoragePublicDirectory(Android.OS.Environment.DirectoryDownloads).AbsolutePath;
                string strFilename = Path.Combine(strExternalStoragePubDirectory, "DatabaseConnection.txt");

                if (File.Exists(strFilename))
                {
                    strReturn = File.ReadAllText(strFilename);
                    // The file is deleted right after it is read, so its content is consumed once
                    // and later calls return null until a new file is placed there.
                    File.Delete(strFilename);
                }
            }
            catch (Exception ex)
            {
                // Any I/O or permission error is only logged; the caller sees null, just as when
                // no file exists.
                System.Console.WriteLine(ex.Message);
            }

            return strReturn;
        }

        [Obsolete]
        public double GetAppVersion()
        {

            // VersionCode is an integer build number (flags 0 request no extra package data) that
            // is widened to double, so 12 is returned as 12.0.
            return Forms.Context.PackageManager.GetPackageInfo(Forms.Context.PackageName, 0).VersionCode;
        }

        public string GetSerialNumber()
        {
            return Build.GetSerial();
        }
    }    
}
