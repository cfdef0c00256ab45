/*
 * Installs a downloaded APK for the update manager on Android, and also handles uninstalling,
 * checking the install permission and opening the settings screen. Init must run first: it stores
 * the activity and its application context in static fields, and the install, uninstall and
 * settings paths use them. PlatformDoUpdate picks a path by API level. From API 24 it writes the
 * bytes to files/updates/update.apk under the app data directory and gives the installer a content
 * URI from the file provider. Below that it writes update.apk to the files directory and opens it
 * through a file URI. Each path returns an empty string as soon as the system screen is launched,
 * not when the install ends.
 */
using System;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using AndroidX.Core.Content.PM;
using Java.IO;

namespace Valtatia.AndroidUpdate
{
    /// <summary>
    /// Update platform manager for Android.
    /// </summary>
    internal class UpdaterImplementation : IUpdater
    {
        /// <summary>
        /// Reports a package installer session's finish as one of two events; it ignores the other
        /// session callbacks.
        /// </summary>
        private class PackageInstallObserver : PackageInstaller.SessionCallback
        {
            public PackageInstallObserver (PackageInstaller piInstaller)
            {
                PackageInstaller = piInstaller;
            }

            private PackageInstaller PackageInstaller { get; }

            public event EventHandler InstallFailed;
            public event EventHandler InstallSucceeded;

            public override void OnActiveChanged (int sessionId, bool active)
            {
            }

            public override void OnBadgingChanged (int sessionId)
            {
            }

            public override void OnCreated (int sessionId)
            {
            }

            public override void OnFinished (int sessionId, bool success)
            {
                // When a session finishes, the callback unregisters itself and disposes the
                // installer it holds, so one observer serves a single session.
                PackageInstaller.UnregisterSessionCallback (this);
                PackageInstaller.Dispose ();

                if (!success)
                {
                    InstallFailed?.Invoke (this, EventArgs.Empty);
                }
                else
                {
                    InstallSucceeded?.Invoke (this, EventArgs.Empty);
                }
            }

            public override void OnProgressChanged (int sessionId, float progress)
            {
            }
        }

        #region IUpdater Implementation

        /// <summary>
        /// Android always reports itself as update capable, so the manager's capability checks pass
        /// on this platform.
        /// </summary>
        public bool PlatformUpdateCapable
        {
            get { return true; }
        }

        #endregion

        /// <summary>
        /// Set only by Init. The settings, uninstall and install methods read these fields, so
        /// calling those methods before Init finds them null.
        /// </summary>
        private static Activity _activity;
        private static Context _appContext;

        public static void Init (Activity aActivity)
        {
            _activity = aActivity;
            _appContext = _activity.ApplicationContext;
        }

        /// <summary>
        /// The package name on Android.
        /// </summary>
        /// <returns>The package name.</returns>
        public string PlatformGetPackageName ()
        {
            return Application.Context.PackageName;
        }

        /// <summary>
        /// The package version on Android.
        /// </summary>
        /// <returns>The package version.</returns>
        public long PlatformGetPackageVersion ()
        {
            // Gives the long version code on newer Android and the plain version code on older
            // releases; the update check sends this number to the server.
            return PackageInfoCompat.GetLongVersionCode (Application.Context.PackageManager.GetPackageInfo (Application.Context.PackageName, 0));
        }

        public bool PlatformHasInstallPermission ()
        {
            // From Android 8 (API 26) an app needs the per-app install unknown apps permission;
            // earlier releases have no such per-app switch, so true is returned.
            if (Build.VERSION.SdkInt >= BuildVersionCodes.O)
            {
                return Application.Context.PackageManager.CanRequestPackageInstalls ();
            }
            else
            {
                return true;
            }
        }

        public void PlatformShowInstallPermissionScreen ()
        {
            // Opens this app's system details page in settings, which is not the install
            // permission screen itself.
            Intent intentScreen = new Intent (Android.Provider.Settings.ActionApplicationDetailsSettings, Android.Net.Uri.Parse ("package:" + Application.Context.PackageName));

            _activity.StartActivity (intentScreen);
        }

        /// <summary>
        /// Allows you to uninstall the package.
        /// </summary>
        /// <returns>Any error that happened trying to uninstall the package.</returns>
        /// <param name="strPackage">The package to uninstall.</param>
        public async Task<string> PlatformDoUninstall (string strPackage)
        {
            // Starts the system uninstall prompt and returns an empty string at once, so the
            // user's choice is never reported back.
            UninstallPackage (strPackage);

            return await Task.FromResult (string.Empty);
        }

        private static void UninstallPackage (string strPackage)
        {
            var intent = new Intent (Intent.ActionDelete);
            intent.SetData (Android.Net.Uri.Parse ("package:" + strPackage));
            _activity.StartActivity (intent);
        }

        /// <summary>
        /// Installs the APK as an update.
        /// </summary>
        /// <param name="abytApk">APK to install.</param>
        public async Task<string> PlatformDoUpdate (byte [] abytApk)
        {
            if (Build.VERSION.SdkInt >= BuildVersionCodes.N)
            {
                InstallApiLevel24 (abytApk);
            }
            else
            {
                InstallApiLevelVeryOld (abytApk);
            }

            return await Task.FromResult (string.Empty);
        }

        private static void InstallApiLevel24 (byte [] abytApk)
        {
            // Each directory level is created separately because Mkdir makes only the last path
            // segment.
            PackageInfo packageInfo = _appContext.PackageManager.GetPackageInfo (_appContext.PackageName, 0);
            var dir = new Java.IO.File (packageInfo.ApplicationInfo.DataDir, "files");
            if (!dir.Exists ())
            {
                dir.Mkdir ();
            }

            dir = new Java.IO.File (packageInfo.ApplicationInfo.DataDir, "files/updates");
            if (!dir.Exists ())
            {
                dir.Mkdir ();
            }

            var file = new Java.IO.File (packageInfo.ApplicationInfo.DataDir, "files/updates/update.apk");
            if (!file.Exists ())
            {
                file.CreateNewFile ();
            }

            // FileOutputStream without append truncates the file, so a leftover update.apk is
            // replaced by the new bytes.
            using (var fos = new FileOutputStream (file))
            {
                fos.Write (abytApk);
            }

            // The authority must match the provider's declared authority, and the file must lie
            // under a path listed in its paths resource, or GetUriForFile throws.
            Android.Net.Uri uri = FileProvider.GetUriForFile (_appContext, _appContext.PackageName + ".AndroidUpdate.fileprovider", file);

            var intent = new Intent (Intent.ActionInstallPackage);
            intent.SetData (uri);
            // Lets the system installer read the content URI, which the provider is not exported
            // to serve otherwise.
            intent.SetFlags (ActivityFlags.GrantReadUriPermission);

            _activity.StartActivity (intent);
        }

        /// <summary>
        /// Installs the APK on older API levels by writing it to app storage and opening it with the
        /// package installer.
        /// </summary>
        /// <param name="abytApk">APK to install.</param>
        private static void InstallApiLevelVeryOld (byte [] abytApk)
        {
            // The File object and the OpenFileOutput name below both refer to the same update.apk
            // in FilesDir.
            var dir = _appContext.FilesDir;
            var file = new Java.IO.File (dir, "update.apk");
            if (!file.Exists ())
            {
                file.CreateNewFile ();
            }

            using (var fos = _appContext.OpenFileOutput ("update.apk", FileCreationMode.WorldReadable))
            {
                fos.Write (abytApk, 0, abytApk.Length);
            }

            StrictMode.SetVmPolicy (new StrictMode.VmPolicy.Builder ().Build ());

            var uri = Android.Net.Uri.FromFile (file);

            var intent = new Intent (Intent.ActionView);
            intent.SetDataAndType (uri, "application/vnd.android.package-archive");
            // SetFlags replaces any earlier flags, so the read grant is added after it and both
            // flags stay set.
            intent.SetFlags (ActivityFlags.NewTask);
            intent.AddFlags (ActivityFlags.GrantReadUriPermission);

            _activity.StartActivity (intent);
        }
    }
}
