/*
 * Copies a file, such as a database path, into the external Downloads folder under the given name.
 * It returns the destination path on success, or a "Failed: " message on any exception, so callers
 * must check the prefix.
 */
using System;
using Android.OS;
using System.IO;

using Valtatia.PCS.Mobile.Interfaces;

[assembly: Xamarin.Forms.Dependency(typeof(Valtatia.PCS.Mobile.Droid.PlatformDependencies.BackUpSQLite))]

namespace Valtatia.PCS.Mobile.Droid.PlatformDependencies
{
    public class BackUpSQLite : IBackUpSQLite
    {
        [Obsolete]
        public string BackUp(string strSource, string strFilename)
        {
            try
            {
                string strDestination = Path.Combine(Android.OS.Environment.ExternalStorageDirectory.AbsolutePath, Android.OS.Environment.DirectoryDownloads, strFilename);
                // Without an overwrite flag, File.Copy throws when the name already exists, so
                // repeating a filename returns the failure text.
                File.Copy(strSource, strDestination);

                return strDestination;
            }
            catch (Exception ex)
            {
                return "Failed: " + ex.Message;
            }
        }
    }
}
