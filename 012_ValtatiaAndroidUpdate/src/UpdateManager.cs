using System;
using System.Threading.Tasks;
using Valtatia.AndroidUpdate.Logging;
using Xamarin.Forms;
using System.Threading;

namespace Valtatia.AndroidUpdate
{
    /// <summary>
    /// This provides the interface to the update client code.
    /// </summary>
    public static class UpdateManager
    {
        #region Private Members
        /// <summary>
        /// Well, we're actively checking for updates, aren't we?
        /// </summary>
        private static bool _enableAutomaticUpdateCheck;

        /// <summary>
        /// A timer used to automatically check for updates.
        /// </summary>
        private static Timer ms_tUpdateTimer;

        /// <summary>
        /// The object that does the platform-specific work.
        /// </summary>
        private static IUpdater UpdaterInstance
        {
            get
            {
                var impl = ms_lImplementation.Value;

                if (impl == null)
                {
                    throw UpdateManager.NotImplementedInReferenceAssembly ();
                }

                return impl;
            }
        }

        /// <summary>
        /// Creates the platform-specific updater for Android platforms
        /// </summary>
        /// <returns>The platform-specific updater implementation.</returns>
        private static IUpdater CreateUpdaterImplementation ()
        {
            return new UpdaterImplementation ();
        }

        /// <summary>
        /// Makes sure that the update timer is started if the timer is enabled and the client is capable of updates.
        /// </summary>
        private static void StartUpdateTimerIfNeeded ()
        {
            if (ms_tUpdateTimer == null && UpdaterInstance.PlatformUpdateCapable)
            {
                if (ms_tUpdateTimer == null && UpdaterInstance.PlatformUpdateCapable)
                {
                    // If we don't already have an update timer running, start one up and check for updates every 12 hours
                    ms_tUpdateTimer = new Timer (OnTimerExpire, null, TimeSpan.FromSeconds (5), TimeSpan.FromHours (12));
                }
            }
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Indicates whether or not the timer automatically checks for updates.  When it is disabled, you can
        /// programmatically trigger a check by using the CheckForUpdates method.
        /// </summary>
        /// <value><c>true</c> if enable automatic update check; otherwise, <c>false</c>.</value>
        public static bool EnableAutomaticUpdateCheck
        {
            get { return _enableAutomaticUpdateCheck; }
            set
            {
                _enableAutomaticUpdateCheck = value;
                if (_enableAutomaticUpdateCheck)
                    StartUpdateTimerIfNeeded ();
            }
        }

        /// <summary>
        /// Base URL of the update service (ending in '/'); null uses the built-in address. The log
        /// upload goes to the same service.
        /// </summary>
        public static string UpdateUrlOverride
        {
            get { return Log.UploadUrlOverride; }
            set { Log.UploadUrlOverride = value; }
        }

        #endregion

        #region Public Events

        public delegate void UpdateAvailableDelegate ();

        public static event UpdateAvailableDelegate UpdateAvailable;

        #endregion

        #region Public Methods

        /// <summary>
        /// Indicates whether or not this platform supports the update manager.
        /// </summary>
        /// <value><c>true</c> if this instance is supported; otherwise, <c>false</c>.</value>
        public static bool IsSupported
        {
            get { return UpdateManager.ms_lImplementation.Value != null; }
        }

        /// <summary>
        /// Check if there is an update available or not, can use the event above that's fired on the main
        /// thread for the same result.
        /// </summary>
        /// <value><c>true</c> if update available; otherwise, <c>false</c>.</value>
        public static bool IsUpdateAvailable { get; private set; } = false;

        /// <summary>
        /// Indicates whether or not this device is capable of updating at all.
        /// </summary>
        /// <value><c>true</c> if the device can update; otherwise, <c>false</c>.</value>
        public static bool UpdateCapable
        {
            get { return UpdaterInstance.PlatformUpdateCapable; }
        }

        /// <summary>
        /// On platforms that support updates, this returns the version of the binary package installed on the device.
        /// Should return 0 on platforms that do not support updates.
        /// </summary>
        /// <value>The package version.</value>
        public static long PackageVersion
        {
            get
            {
                if (!UpdaterInstance.PlatformUpdateCapable)
                {
                    return 0;
                }

                return UpdaterInstance.PlatformGetPackageVersion ();
            }
        }

        /// <summary>
        /// Determines the name of the package.
        /// </summary>
        /// <value>The name of the package.</value>
        public static string PackageName
        {
            get
            {
                if (!UpdaterInstance.PlatformUpdateCapable)
                {
                    return string.Empty;
                }

                return UpdaterInstance.PlatformGetPackageName ();
            }
        }

        /// <summary>
        /// Call this method to install the update.
        /// </summary>
        /// <param name="abytApk">The APK to install if user approves.</param>
        public static Task<string> InstallUpdate (byte [] abytApk)
        {
            if (UpdaterInstance.PlatformUpdateCapable)
            {
                return UpdaterInstance.PlatformDoUpdate (abytApk);
            }

            return Task.FromResult ("Updates are not supported on this platform");
        }

        /// <summary>
        /// Call this method to uninstall a package if it's installed and exists.
        /// </summary>
        /// <param name="strPackage">The package name to uninstall.</param>
        public static Task<string> UninstallPackage (string strPackage)
        {
            UpdaterInstance.PlatformDoUninstall (strPackage);
            return Task.FromResult (string.Empty);
        }

        /// <summary>
        /// Call this method to determine if the update permission has been given or not, true being that it is.
        /// </summary>
        public static bool HasInstallPermission ()
        {
            return UpdaterInstance.PlatformUpdateCapable
                && UpdaterInstance.PlatformHasInstallPermission ();
        }

        /// <summary>
        /// Tells the platform implementation to bring up the system settings menu to an update permission, if it
        /// exists on that platform.
        /// </summary>
        public static void ShowInstallPermissionScreen ()
        {
            if (UpdaterInstance.PlatformUpdateCapable)
            {
                UpdaterInstance.PlatformShowInstallPermissionScreen ();
            }
        }

        /// <summary>
        /// Call this method to trigger the background update check manually.  If an update is available,
        /// IsUpdateAvailable will be set and the page can then call InstallUpdate when the user presses the
        /// accept button.
        /// </summary>
        public static async void BackgroundUpdateCheck ()
        {
            // If we are good to update, then do so
            if (UpdaterInstance.PlatformUpdateCapable)
            {
                // Send this off to check for updates quickly.
                await CheckForUpdates ();
            }
        }

        /// <summary>
        /// Queries the server for updates, availability can be determined using the resulting value.
        /// </summary>
        /// <returns>True if an update is available, false if not or there's a failure checking for updates.</returns>
        public static async Task<bool> CheckForUpdates ()
        {
            if (UpdaterInstance.PlatformUpdateCapable)
            {
                IsUpdateAvailable = await new UpdateClient () { UpdateUrlOverride = UpdateUrlOverride }.CheckUpdate (PackageName, PackageVersion);

                return IsUpdateAvailable;
            }

            return false;
        }


        #endregion

        #region Private Methods

        /// <summary>
        /// Fires whenever the update timer expires, hitting the server to see if an update is available.
        /// </summary>
        /// <param name="arg">Nothing set as of yet.</param>
        private static void OnTimerExpire (object arg)
        {
            // Only fire if we're supposed to be checking
            if (EnableAutomaticUpdateCheck)
            {
                Device.BeginInvokeOnMainThread (async () =>
                {
                    if (await CheckForUpdates ())
                        UpdateManager.UpdateAvailable?.Invoke ();
                });
            }
        }

        /// <summary>
        /// Thrown by the portable version of this assembly when the functionality in question has not been implemented
        /// in the portable version of the assembly.
        /// </summary>
        /// <returns>The exception.</returns>
        private static Exception NotImplementedInReferenceAssembly ()
        {
            return new NotImplementedException ("This functionality is not implemented in the portable version of this assembly.  You should reference the NuGet package from your main application project in order to reference the platform-specific implementation.");
        }

        #endregion

        /// <summary>
        /// Lazily creates the update implementation, which is platform-specific.
        /// </summary>
        private static Lazy<IUpdater> ms_lImplementation = new Lazy<IUpdater> (() => UpdateManager.CreateUpdaterImplementation (), System.Threading.LazyThreadSafetyMode.PublicationOnly);

        public static void Init (Android.App.Activity aActivity, bool enableAutmaticUpdateCheck = true)
        {
            EnableAutomaticUpdateCheck = enableAutmaticUpdateCheck;

            UpdaterImplementation.Init (aActivity);

            if (enableAutmaticUpdateCheck)
            {
                // Start up the update timer if there is none left up
                StartUpdateTimerIfNeeded ();
            }
        }
    }
}
