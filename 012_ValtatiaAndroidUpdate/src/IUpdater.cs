using System.Threading.Tasks;

namespace Valtatia.AndroidUpdate
{
    /// <summary>
    /// The platform-specific work UpdateManager hands on: what the platform can do, the installed
    /// package, the install permission, and installing or removing a package.
    /// </summary>
    internal interface IUpdater
    {
        /// <summary>Whether this platform can update the app at all.</summary>
        bool PlatformUpdateCapable { get; }

        /// <summary>The installed package's name.</summary>
        string PlatformGetPackageName ();

        /// <summary>The installed package's version code.</summary>
        long PlatformGetPackageVersion ();

        /// <summary>Whether the app may install packages.</summary>
        bool PlatformHasInstallPermission ();

        /// <summary>Opens the system screen where the install permission is given.</summary>
        void PlatformShowInstallPermissionScreen ();

        /// <summary>Uninstalls a package; returns an error text, empty on success.</summary>
        Task<string> PlatformDoUninstall (string strPackage);

        /// <summary>Installs the APK as an update; returns an error text, empty on success.</summary>
        Task<string> PlatformDoUpdate (byte [] abytApk);
    }
}
