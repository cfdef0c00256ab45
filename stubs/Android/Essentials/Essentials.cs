// Stand-in for Xamarin.Essentials: the APIs the app calls. The package's net build throws off-device,
// so these answer from the Android device stand-in (Android.StandIn.AndroidDevice): its network
// setting, its permissions, its storage folder, its main thread, its package version, its clipboard,
// the files its user picks, and the activities it starts (launcher, browser).
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Android.StandIn;

namespace Xamarin.Essentials
{
	#region Platform

	public static class Platform
	{
		public static Android.App.Activity CurrentActivity { get; private set; }

		public static void Init(Android.App.Activity actActivity, Android.OS.Bundle bBundle)
		{
			CurrentActivity = actActivity;
		}

		/// <summary>
		/// Empty here: RequestAsync finishes at once, so no request waits for this result.
		/// Xamarin.Essentials completes its pending permission requests from this call.
		/// </summary>
		public static void OnRequestPermissionsResult(int intRequestCode, string[] astrPermissions, Android.Content.PM.Permission[] apGrantResults)
		{
		}
	}

	#endregion

	#region Connectivity

	public enum NetworkAccess
	{
		Unknown = 0,
		None = 1,
		Local = 2,
		ConstrainedInternet = 3,
		Internet = 4,
	}

	public static class Connectivity
	{
		/// <summary>The device's network state (device setting Network).</summary>
		public static NetworkAccess NetworkAccess
		{
			get
			{
				return Enum.TryParse(AndroidDevice.Network, true, out NetworkAccess naAccess) ? naAccess : NetworkAccess.Unknown;
			}
		}
	}

	#endregion

	#region Permissions

	public enum PermissionStatus
	{
		Unknown = 0,
		Denied = 1,
		Disabled = 2,
		Granted = 3,
		Restricted = 4,
	}

	public static class Permissions
	{
		/// <summary>A permission the app asks for: the Android permission names behind it.</summary>
		public abstract class BasePermission
		{
			protected abstract string[] AndroidPermissions { get; }

			public virtual Task<PermissionStatus> CheckStatusAsync()
			{
				foreach (string strPermission in AndroidPermissions)
					if (!AndroidDevice.IsPermissionGranted(strPermission))
						return Task.FromResult(PermissionStatus.Denied);
				return Task.FromResult(PermissionStatus.Granted);
			}

			/// <summary>The user answers as the device's settings say (DeniedPermissions).</summary>
			public virtual Task<PermissionStatus> RequestAsync() => CheckStatusAsync();

			/// <summary>
			/// Always false. Xamarin.Essentials returns true after the user has denied the
			/// permission before without choosing not to be asked again.
			/// </summary>
			public virtual bool ShouldShowRationale() => false;
		}

		public class StorageWrite : BasePermission
		{
			protected override string[] AndroidPermissions => new[] { Android.Manifest.Permission.WriteExternalStorage };
		}

		public class StorageRead : BasePermission
		{
			protected override string[] AndroidPermissions => new[] { Android.Manifest.Permission.ReadExternalStorage };
		}

		public class Phone : BasePermission
		{
			protected override string[] AndroidPermissions => new[] { Android.Manifest.Permission.ReadPhoneState };
		}

		public class Camera : BasePermission
		{
			protected override string[] AndroidPermissions => new[] { Android.Manifest.Permission.Camera };
		}

		public static Task<PermissionStatus> CheckStatusAsync<TPermission>() where TPermission : BasePermission, new()
			=> new TPermission().CheckStatusAsync();

		public static Task<PermissionStatus> RequestAsync<TPermission>() where TPermission : BasePermission, new()
			=> new TPermission().RequestAsync();

		public static bool ShouldShowRationale<TPermission>() where TPermission : BasePermission, new()
			=> new TPermission().ShouldShowRationale();
	}

	#endregion

	#region FileSystem, files

	public static class FileSystem
	{
		public static string CacheDirectory => AndroidDevice.CacheDir;
		public static string AppDataDirectory => AndroidDevice.FilesDir;
	}

	public class FileBase
	{
		public FileBase(string strFullPath) : this(strFullPath, null) { }

		public FileBase(string strFullPath, string strContentType)
		{
			FullPath = strFullPath;
			FileName = Path.GetFileName(strFullPath);
			ContentType = strContentType ?? ContentTypeOf(strFullPath);
		}

		public string FullPath { get; }
		public string FileName { get; set; }
		public string ContentType { get; set; }

		public Task<Stream> OpenReadAsync() => Task.FromResult<Stream>(File.OpenRead(FullPath));

		private static string ContentTypeOf(string strPath)
		{
			switch (Path.GetExtension(strPath).ToLowerInvariant())
			{
				case ".pdf": return "application/pdf";
				case ".jpg": case ".jpeg": return "image/jpeg";
				case ".png": return "image/png";
				case ".txt": return "text/plain";
				case ".json": return "application/json";
				case ".csv": return "text/csv";
				default: return "application/octet-stream";
			}
		}
	}

	public class ReadOnlyFile : FileBase
	{
		public ReadOnlyFile(string strFullPath) : base(strFullPath) { }
		public ReadOnlyFile(string strFullPath, string strContentType) : base(strFullPath, strContentType) { }
	}

	public class FileResult : FileBase
	{
		public FileResult(string strFullPath) : base(strFullPath) { }
		public FileResult(string strFullPath, string strContentType) : base(strFullPath, strContentType) { }
	}

	public class PickOptions
	{
		public string PickerTitle { get; set; }
	}

	public class MediaPickerOptions
	{
		public string Title { get; set; }
	}

	/// <summary>The user picks the next file queued on the device (AndroidDevice.FilesToPick); none: cancelled.</summary>
	public static class FilePicker
	{
		public static Task<FileResult> PickAsync(PickOptions poOptions = null) => Task.FromResult(NextPick());

		internal static FileResult NextPick()
		{
			return AndroidDevice.FilesToPick.TryDequeue(out string strPath) ? new FileResult(strPath) : null;
		}
	}

	/// <summary>Photos: the camera and the gallery give the next file queued on the device.</summary>
	public static class MediaPicker
	{
		/// <summary>
		/// Always true. Xamarin.Essentials reports whether the device has a camera that can
		/// capture.
		/// </summary>
		public static bool IsCaptureSupported => true;
		public static Task<FileResult> CapturePhotoAsync(MediaPickerOptions mpoOptions = null) => Task.FromResult(FilePicker.NextPick());
		public static Task<FileResult> PickPhotoAsync(MediaPickerOptions mpoOptions = null) => Task.FromResult(FilePicker.NextPick());
	}

	#endregion

	#region Launcher, Browser, Clipboard

	public class OpenFileRequest
	{
		public OpenFileRequest() { }
		public OpenFileRequest(string strTitle, FileBase fbFile) { Title = strTitle; File = fbFile; }
		public string Title { get; set; }
		public FileBase File { get; set; }
	}

	/// <summary>Opens URIs and files in other apps: an ACTION_VIEW intent started on the device.</summary>
	public static class Launcher
	{
		public static Task OpenAsync(string strUri) => OpenAsync(new Uri(strUri));

		public static Task OpenAsync(Uri uUri)
		{
			StartView(Android.Net.Uri.Parse(uUri.AbsoluteUri), null);
			return Task.CompletedTask;
		}

		public static Task OpenAsync(OpenFileRequest ofrRequest)
		{
			if (ofrRequest?.File == null)
				throw new ArgumentNullException(nameof(ofrRequest));
			if (!System.IO.File.Exists(ofrRequest.File.FullPath))
				throw new FileNotFoundException("File not found", ofrRequest.File.FullPath);
			StartView(Android.Net.Uri.FromFile(new Java.IO.File(ofrRequest.File.FullPath)), ofrRequest.File.ContentType);
			return Task.CompletedTask;
		}

		/// <summary>
		/// Always true, whatever the URI. Xamarin.Essentials asks Android whether any app can open
		/// it.
		/// </summary>
		public static Task<bool> CanOpenAsync(string strUri) => Task.FromResult(true);

		internal static void StartView(Android.Net.Uri uUri, string strType)
		{
			var intentView = new Android.Content.Intent(Android.Content.Intent.ActionView);
			if (strType != null)
				intentView.SetDataAndType(uUri, strType);
			else
				intentView.SetData(uUri);
			intentView.SetFlags(Android.Content.ActivityFlags.GrantReadUriPermission | Android.Content.ActivityFlags.NewTask);
			Android.App.Application.Context.StartActivity(intentView);
		}
	}

	public enum BrowserLaunchMode { SystemPreferred = 0, External = 1 }

	public static class Browser
	{
		public static Task OpenAsync(string strUri) => OpenAsync(new Uri(strUri));

		public static Task OpenAsync(Uri uUri)
		{
			Launcher.StartView(Android.Net.Uri.Parse(uUri.AbsoluteUri), null);
			return Task.CompletedTask;
		}

		public static Task<bool> OpenAsync(Uri uUri, BrowserLaunchMode blmMode)
		{
			// The launch mode is ignored and true is always returned. Xamarin.Essentials returns
			// whether a browser was opened.
			Launcher.StartView(Android.Net.Uri.Parse(uUri.AbsoluteUri), null);
			return Task.FromResult(true);
		}
	}

	public static class Clipboard
	{
		public static bool HasText => !string.IsNullOrEmpty(AndroidDevice.ClipboardText);

		public static Task SetTextAsync(string strText)
		{
			AndroidDevice.ClipboardText = strText;
			return Task.CompletedTask;
		}

		public static Task<string> GetTextAsync() => Task.FromResult(AndroidDevice.ClipboardText);
	}

	#endregion

	#region MainThread, AppInfo, VersionTracking, DeviceInfo

	public static class MainThread
	{
		public static bool IsMainThread => AndroidDevice.IsMainThread;

		public static void BeginInvokeOnMainThread(Action actAction)
		{
			if (IsMainThread)
				actAction();
			else
				AndroidDevice.BeginInvokeOnMainThread(actAction);
		}

		public static Task InvokeOnMainThreadAsync(Action actAction)
		{
			var tcsDone = new TaskCompletionSource<bool>();
			BeginInvokeOnMainThread(() =>
			{
				try { actAction(); tcsDone.SetResult(true); }
				catch (Exception ex) { tcsDone.SetException(ex); }
			});
			return tcsDone.Task;
		}
	}

	public static class AppInfo
	{
		public static string PackageName => AndroidDevice.PackageName;
		public static string Name => AndroidDevice.AppName;
		public static string VersionString => AndroidDevice.VersionName;
		public static Version Version => Version.TryParse(VersionString, out Version v) ? v : new Version(0, 0);
		public static string BuildString => AndroidDevice.VersionCode.ToString();
	}

	/// <summary>Versions this app has run as, kept in a file in the app's data folder.</summary>
	public static class VersionTracking
	{
		private static string HistoryFile => Path.Combine(AndroidDevice.FilesDir, "versiontracking.txt");

		private static List<string> ReadHistory()
		{
			return System.IO.File.Exists(HistoryFile) ? new List<string>(System.IO.File.ReadAllLines(HistoryFile)) : new List<string>();
		}

		public static void Track()
		{
			List<string> lstHistory = ReadHistory();
			IsFirstLaunchForCurrentVersion = !lstHistory.Contains(CurrentVersion);
			IsFirstLaunchEver = lstHistory.Count == 0;
			if (IsFirstLaunchForCurrentVersion)
				System.IO.File.AppendAllLines(HistoryFile, new[] { CurrentVersion });
		}

		public static bool IsFirstLaunchEver { get; private set; }
		public static bool IsFirstLaunchForCurrentVersion { get; private set; }
		public static string CurrentVersion => AppInfo.VersionString;
		public static string CurrentBuild => AppInfo.BuildString;
		public static IEnumerable<string> VersionHistory => ReadHistory();
	}

	public readonly struct DevicePlatform : IEquatable<DevicePlatform>
	{
		private readonly string m_strName;
		private DevicePlatform(string strName) { m_strName = strName; }

		public static DevicePlatform Android { get; } = new DevicePlatform("Android");
		public static DevicePlatform iOS { get; } = new DevicePlatform("iOS");
		public static DevicePlatform UWP { get; } = new DevicePlatform("UWP");
		public static DevicePlatform Unknown { get; } = new DevicePlatform("Unknown");

		public bool Equals(DevicePlatform other) => m_strName == other.m_strName;
		public override bool Equals(object obj) => obj is DevicePlatform dp && Equals(dp);
		public override int GetHashCode() => m_strName?.GetHashCode() ?? 0;
		public override string ToString() => m_strName;
		public static bool operator ==(DevicePlatform left, DevicePlatform right) => left.Equals(right);
		public static bool operator !=(DevicePlatform left, DevicePlatform right) => !left.Equals(right);
	}

	public static class DeviceInfo
	{
		public static DevicePlatform Platform => DevicePlatform.Android;
		public static string Model => AndroidDevice.Model;
		public static string Manufacturer => AndroidDevice.Manufacturer;
	}

	#endregion
}
