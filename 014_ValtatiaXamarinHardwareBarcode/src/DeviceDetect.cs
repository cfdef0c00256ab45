/*
 * Probes the Android device for installed components: shared libraries known to the package
 * manager, native library files in the vendor and system library folders, installed package names,
 * and single file paths. Every probe catches all exceptions and reports false, so callers get a
 * plain yes or no and never an error. The methods keep no shared state and can be called in any
 * order.
 */
using System.Collections.Generic;
using System.IO;

namespace Valtatia.Xamarin.HardwareBarcode;

static class DeviceDetect
{
    /// <summary>
    /// Checks two package manager lists in turn and returns true on the first exact name match. A
    /// null PackageManager makes the foreach throw, which the catch turns into a move to the next
    /// source.
    /// </summary>
    public static bool DoesSharedLibraryExist(string strLibraryName)
    {
        // Try GetSystemSharedLibraryNames
        try
        {
            var astrLibNames = Android.App.Application.Context.PackageManager?.GetSystemSharedLibraryNames();
            foreach (var strName in astrLibNames)
            {
                if (strName == strLibraryName)
                    return true;
            }
        }
        catch { }

        // Try GetSharedLibraries
        try
        {
            // Second source, queried with PackageInstallReason.Unknown; failure here ends the
            // search with false.
            var alislSharedLibraries =
                Android.App.Application.Context.PackageManager?.GetSharedLibraries(Android.Content.PM.PackageInstallReason.Unknown);
            foreach (var slInfo in alislSharedLibraries)
            {
                if (slInfo.Name == strLibraryName)
                    return true;
            }
        }
        catch { }

        return false;
    }

    /// <summary>
    /// Searches /vendor/lib, /vendor/lib64, /system/lib and /system/lib64 in that order, stopping
    /// at the first file whose name starts with the given text, so "libscan" matches "libscan.so"
    /// and also "libscanner.so". A missing or unreadable folder throws inside its own try, so the
    /// search goes on with the next folder.
    /// </summary>
    public static bool DoesSystemLibraryExist(string strLibraryName)
    {
        // Try vendor/lib
        try
        {
            var aFiles = Directory.EnumerateFiles("/vendor/lib");
            foreach (var file in aFiles)
            {
                // EnumerateFiles yields full paths, so the file name is compared.
                if (Path.GetFileName(file).StartsWith(strLibraryName))
                    return true;
            }
        }
        catch { }

        // Try vendor/lib64
        try
        {
            var aFiles = Directory.EnumerateFiles("/vendor/lib64");
            foreach (var file in aFiles)
            {
                if (Path.GetFileName(file).StartsWith(strLibraryName))
                    return true;
            }
        }
        catch { }

        // Try system/lib
        try
        {
            var aFiles = Directory.EnumerateFiles("/system/lib");
            foreach (var file in aFiles)
            {
                if (Path.GetFileName(file).StartsWith(strLibraryName))
                    return true;
            }
        }
        catch { }

        // Try system/lib64
        try
        {
            var aFiles = Directory.EnumerateFiles("/system/lib64");
            foreach (var file in aFiles)
            {
                if (Path.GetFileName(file).StartsWith(strLibraryName))
                    return true;
            }
        }
        catch { }

        return false;
    }

    /// <summary>
    /// Exact, case-sensitive comparison against every installed package name; true if at least one
    /// matches.
    /// </summary>
    public static bool IsSystemPackageInstalled(string strPackageName)
    {
        try
        {
            var apiPackages = Android.App.Application.Context.PackageManager?.
                GetInstalledPackages(Android.Content.PM.PackageInfoFlags.SharedLibraryFiles);
            var astrMatches = new List<string>();
            foreach (var piPackage in apiPackages)
            {
                if (piPackage.PackageName.Equals(strPackageName))
                {
                    astrMatches.Add(piPackage.PackageName);
                    continue;
                }
            }
            return astrMatches.Count > 0;
        }
        catch { }

        return false;
    }

    /// <summary>
    /// Case-sensitive substring test: "scan" matches "a.b.scanner" but not "a.b.Scanner".
    /// </summary>
    public static bool AnySystemPackageNamesContain(string strPartialPackageName)
    {
        try
        {
            var apiPackages = Android.App.Application.Context.PackageManager?.
                GetInstalledPackages(Android.Content.PM.PackageInfoFlags.SharedLibraryFiles);
            var astrMatches = new List<string>();
            foreach (var piPackage in apiPackages)
            {
                if (piPackage.PackageName.Contains(strPartialPackageName))
                    astrMatches.Add(piPackage.PackageName);
            }
            return astrMatches.Count > 0;
        }
        catch { }
        
        return false;
    }

    /// <summary>
    /// Returns the File.Exists result, with any exception turned into false like the other probes.
    /// </summary>
    public static bool FileExists(string strFile)
    {
        try
        {
            return File.Exists(strFile);
        }
        catch { }

        return false;
    }
}
