/*
 * Registers a non-exported content provider that grants per-URI access to the files listed in the
 * paths resource; the API 24 install path builds its URIs against this authority suffix.
 */
using Android.App;
using Android.Content;
using AndroidX.Core.Content;

namespace Valtatia.AndroidUpdate
{
    [ContentProvider (new[] { "${applicationId}.AndroidUpdate.fileprovider" },
            Name = "valtatia.androidupdate.fileprovider",
            Exported = false,
            GrantUriPermissions = true)]
    [MetaData ("android.support.FILE_PROVIDER_PATHS",
        Resource = "@xml/android_update_file_paths")]
    internal class FileProvider : AndroidX.Core.Content.FileProvider
    {
        public FileProvider () : base ()
        {
        }
    }
}
