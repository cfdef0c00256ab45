// Stand-in: Android.Content, Android.Content.PM and Android.Content.Res. The package manager answers
// from the device stand-in's settings (installed packages, shared libraries, version), assets are
// files in <storage>/assets, a started activity is recorded (and launched when it names a class).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Android.StandIn;

namespace Android.Content
{
	/// <summary>Access to the app and device: package, storage, services, receivers, activities.</summary>
	public abstract class Context : Java.Lang.Object
	{
		public const string InputMethodService = "input_method";
		public const string AudioService = "audio";
		public const string VibratorService = "vibrator";

		public virtual string PackageName => AndroidDevice.PackageName;
		public virtual PackageManager PackageManager { get; } = new PackageManager();
		public virtual Context ApplicationContext => Android.App.Application.Context;
		public virtual AssetManager Assets { get; } = new AssetManager();
		public virtual ContentResolver ContentResolver { get; } = new ContentResolver();
		public virtual Resources Resources { get; } = new Resources();
		public virtual Java.IO.File FilesDir => new Java.IO.File(AndroidDevice.FilesDir);
		public virtual Java.IO.File CacheDir => new Java.IO.File(AndroidDevice.CacheDir);

		/// <summary>Opens a file in the app's files folder for writing, replacing what it held.</summary>
		public virtual Stream OpenFileOutput(string strName, FileCreationMode fcmMode)
		{
			// fcmMode is ignored, so the file is always emptied. Android's append mode would keep
			// what it held.
			Directory.CreateDirectory(AndroidDevice.FilesDir);
			return new FileStream(Path.Combine(AndroidDevice.FilesDir, strName), FileMode.Create);
		}

		/// <summary>Starts an activity: recorded on the device; an intent naming an activity class launches it.</summary>
		public virtual void StartActivity(Intent intent)
		{
			// An intent that names no activity class is only recorded. On Android, an intent that
			// no installed activity can handle throws ActivityNotFoundException.
			AndroidDevice.OnActivityStarted(intent);
			// As on a device, the new activity starts after the caller's current callback returns.
			if (intent.ComponentType != null && typeof(Android.App.Activity).IsAssignableFrom(intent.ComponentType))
				AndroidDevice.BeginInvokeOnMainThread(() => Android.App.Activity.Launch(intent.ComponentType, intent));
		}

		public virtual object GetSystemService(string strName)
		{
			// Every other name, AudioService and VibratorService included, gives null here.
			// Android returns the matching system manager for those names.
			if (strName == InputMethodService)
				return new Android.Views.InputMethods.InputMethodManager();
			return null;
		}

		public virtual Intent RegisterReceiver(BroadcastReceiver brReceiver, IntentFilter ifFilter)
		{
			lock (AndroidDevice.Receivers)
				AndroidDevice.Receivers.Add(Tuple.Create(brReceiver, ifFilter));
			return null;
		}

		public virtual void UnregisterReceiver(BroadcastReceiver brReceiver)
		{
			lock (AndroidDevice.Receivers)
				AndroidDevice.Receivers.RemoveAll(t => t.Item1 == brReceiver);
		}

		public virtual void SendBroadcast(Intent intent)
		{
			AndroidDevice.SendBroadcast(intent);
		}

		public virtual Permission CheckSelfPermission(string strPermission)
		{
			return AndroidDevice.IsPermissionGranted(strPermission) ? Permission.Granted : Permission.Denied;
		}

		/// <summary>
		/// The id itself comes back as decimal text, such as "42" for 42. Android looks up the
		/// string resource and throws Resources.NotFoundException for an unknown id.
		/// </summary>
		public string GetString(int intResId) => intResId.ToString();
	}

	public class ContextWrapper : Context { }

	/// <summary>Reads system settings; see Android.Provider.Settings.</summary>
	public class ContentResolver : Java.Lang.Object { }

	/// <summary>A message to start an activity or reach a receiver, with its extras.</summary>
	public class Intent : Java.Lang.Object
	{
		#region Constants

		public const string ActionView = "android.intent.action.VIEW";
		public const string ActionDelete = "android.intent.action.DELETE";
		public const string ActionInstallPackage = "android.intent.action.INSTALL_PACKAGE";
		public const string ActionSend = "android.intent.action.SEND";
		public const string ActionMain = "android.intent.action.MAIN";
		public const string ExtraText = "android.intent.extra.TEXT";
		public const string ExtraStream = "android.intent.extra.STREAM";
		public const string CategoryLauncher = "android.intent.category.LAUNCHER";

		#endregion

		#region Constructors

		public Intent() { }
		public Intent(string strAction) { Action = strAction; }
		public Intent(string strAction, Android.Net.Uri uriData) { Action = strAction; Data = uriData; }
		public Intent(Context ctxContext, Type tComponent) { ComponentType = tComponent; }

		#endregion

		#region Properties

		public string Action { get; set; }
		public Android.Net.Uri Data { get; private set; }
		public string Type { get; private set; }
		public ActivityFlags Flags { get; private set; }
		/// <summary>The activity class the intent names, if any.</summary>
		public Type ComponentType { get; }
		public Bundle Extras { get; private set; }

		#endregion

		#region Methods

		public Intent SetData(Android.Net.Uri uriData) { Data = uriData; return this; }
		public Intent SetDataAndType(Android.Net.Uri uriData, string strType) { Data = uriData; Type = strType; return this; }
		public Intent SetType(string strType) { Type = strType; return this; }
		public Intent SetFlags(ActivityFlags afFlags) { Flags = afFlags; return this; }
		public Intent AddFlags(ActivityFlags afFlags) { Flags |= afFlags; return this; }
		public Intent SetAction(string strAction) { Action = strAction; return this; }

		private Intent Put(string strName, object objValue)
		{
			Extras ??= new Bundle();
			Extras.Put(strName, objValue);
			return this;
		}

		public Intent PutExtra(string strName, string strValue) => Put(strName, strValue);
		public Intent PutExtra(string strName, int intValue) => Put(strName, intValue);
		public Intent PutExtra(string strName, bool blnValue) => Put(strName, blnValue);
		public Intent PutExtra(string strName, byte[] abytValue) => Put(strName, abytValue);
		public Intent PutExtra(string strName, long lngValue) => Put(strName, lngValue);

		public string GetStringExtra(string strName) => Extras?.GetString(strName);
		public int GetIntExtra(string strName, int intDefault) => Extras != null && Extras.Get(strName) is int i ? i : intDefault;
		public bool GetBooleanExtra(string strName, bool blnDefault) => Extras != null && Extras.Get(strName) is bool b ? b : blnDefault;
		public byte[] GetByteArrayExtra(string strName) => Extras?.Get(strName) as byte[];
		public bool HasExtra(string strName) => Extras != null && Extras.ContainsKey(strName);

		public override string ToString() => (Action ?? ComponentType?.Name) + (Data != null ? " " + Data : "");

		#endregion
	}

	[Flags]
	public enum FileCreationMode { Private = 0, WorldReadable = 1 }

	[Flags]
	public enum ActivityFlags
	{
		GrantReadUriPermission = 0x1,
		GrantWriteUriPermission = 0x2,
		NoHistory = 0x40000000,
		ClearTop = 0x4000000,
		NewTask = 0x10000000,
		ClearTask = 0x8000,
	}

	/// <summary>Receives broadcasts sent on the device.</summary>
	public abstract class BroadcastReceiver : Java.Lang.Object
	{
		public abstract void OnReceive(Context context, Intent intent);
	}

	public class IntentFilter : Java.Lang.Object
	{
		private readonly List<string> m_lstActions = new List<string>();

		public IntentFilter() { }
		public IntentFilter(string strAction) { m_lstActions.Add(strAction); }

		public void AddAction(string strAction) => m_lstActions.Add(strAction);
		public bool HasAction(string strAction) => m_lstActions.Contains(strAction);
	}
}

namespace Android.Content.PM
{
	public enum Permission
	{
		Denied = -1,
		Granted = 0,
	}

	[Flags]
	public enum ConfigChanges
	{
		Orientation = 0x80,
		ScreenSize = 0x400,
		UiMode = 0x200,
		ScreenLayout = 0x100,
		SmallestScreenSize = 0x800,
		Keyboard = 0x10,
		KeyboardHidden = 0x20,
	}

	public enum ScreenOrientation { Unspecified = -1, Landscape = 0, Portrait = 1 }

	public enum LaunchMode { Multiple = 0, SingleTop = 1, SingleTask = 2, SingleInstance = 3 }

	public enum PackageInstallReason { Unknown = 0, Policy = 1, DeviceRestore = 2, DeviceSetup = 3, User = 4 }

	[Flags]
	public enum PackageInfoFlags
	{
		Activities = 0x1,
		MetaData = 0x80,
		SharedLibraryFiles = 0x400,
	}

	/// <summary>Answers about packages from the device stand-in's settings.</summary>
	public class PackageManager : Java.Lang.Object
	{
		public PackageInfo GetPackageInfo(string strPackageName, int intFlags)
		{
			return GetPackageInfo(strPackageName, (PackageInfoFlags)intFlags);
		}

		public PackageInfo GetPackageInfo(string strPackageName, PackageInfoFlags pifFlags)
		{
			// The flags are ignored. Every installed package other than this app reports version
			// code 1 and version name "1.0", rather than its own version as on Android.
			if (strPackageName != AndroidDevice.PackageName && !AndroidDevice.InstalledPackages.Contains(strPackageName))
				throw new NameNotFoundException(strPackageName);
			bool blnOwn = strPackageName == AndroidDevice.PackageName;
			return new PackageInfo
			{
				PackageName = strPackageName,
				LongVersionCode = blnOwn ? AndroidDevice.VersionCode : 1,
				VersionName = blnOwn ? AndroidDevice.VersionName : "1.0",
				ApplicationInfo = new ApplicationInfo
				{
					PackageName = strPackageName,
					DataDir = blnOwn ? AndroidDevice.DataDir : Path.Combine(AndroidDevice.Root, "data", "data", strPackageName),
				},
			};
		}

		/// <summary>Whether the user allowed this app to install packages (device setting CanInstallPackages).</summary>
		public bool CanRequestPackageInstalls()
		{
			return bool.Parse(AndroidDevice.GetSetting("CanInstallPackages", "true"));
		}

		public string[] GetSystemSharedLibraryNames()
		{
			return AndroidDevice.SharedLibraries;
		}

		public IList<SharedLibraryInfo> GetSharedLibraries(PackageInstallReason pirFlags)
		{
			return AndroidDevice.SharedLibraries.Select(s => new SharedLibraryInfo { Name = s }).ToList();
		}

		public IList<PackageInfo> GetInstalledPackages(PackageInfoFlags pifFlags)
		{
			return new[] { AndroidDevice.PackageName }.Concat(AndroidDevice.InstalledPackages)
				.Select(s => GetPackageInfo(s, pifFlags)).ToList();
		}

		public class NameNotFoundException : Java.Lang.Exception
		{
			public NameNotFoundException(string strName) : base(strName) { }
		}
	}

	public class PackageInfo : Java.Lang.Object
	{
		public string PackageName { get; set; }
		public long LongVersionCode { get; set; }
		[Obsolete]
		public int VersionCode => (int)LongVersionCode;
		public string VersionName { get; set; }
		public ApplicationInfo ApplicationInfo { get; set; }
	}

	public class ApplicationInfo : Java.Lang.Object
	{
		public string PackageName { get; set; }
		public string DataDir { get; set; }
	}

	public class SharedLibraryInfo : Java.Lang.Object
	{
		public string Name { get; set; }
	}

	/// <summary>Package installer sessions; no session is created off-device.</summary>
	public class PackageInstaller : Java.Lang.Object
	{
		private readonly List<SessionCallback> m_lstCallbacks = new List<SessionCallback>();

		/// <summary>
		/// Callbacks are only kept in the list and none is ever called, since no install session is
		/// created here.
		/// </summary>
		public void RegisterSessionCallback(SessionCallback scCallback) => m_lstCallbacks.Add(scCallback);
		public void UnregisterSessionCallback(SessionCallback scCallback) => m_lstCallbacks.Remove(scCallback);

		public abstract class SessionCallback : Java.Lang.Object
		{
			public abstract void OnActiveChanged(int sessionId, bool active);
			public abstract void OnBadgingChanged(int sessionId);
			public abstract void OnCreated(int sessionId);
			public abstract void OnFinished(int sessionId, bool success);
			public abstract void OnProgressChanged(int sessionId, float progress);
		}
	}
}

namespace Android.Content.Res
{
	/// <summary>
	/// The app's assets (packaged in the APK on a device): files in an Assets folder beside the running
	/// program, else in &lt;storage&gt;/assets. A missing asset throws, as on a device.
	/// </summary>
	public class AssetManager : Java.Lang.Object
	{
		private static string Find(string strName)
		{
			foreach (string strFolder in new[] { Path.Combine(AppContext.BaseDirectory, "Assets"), Path.Combine(AndroidDevice.Root, "assets") })
			{
				string strPath = Path.Combine(strFolder, strName);
				if (File.Exists(strPath))
					return strPath;
			}
			throw new Java.IO.FileNotFoundException(strName);
		}

		public AssetFileDescriptor OpenFd(string strName)
		{
			return new AssetFileDescriptor(strName, Find(strName));
		}

		public Stream Open(string strName)
		{
			return File.OpenRead(Find(strName));
		}
	}

	/// <summary>An asset opened for a player: its name and where it lies.</summary>
	public class AssetFileDescriptor : Java.Lang.Object
	{
		public AssetFileDescriptor(string strName, string strPath) { Name = strName; FilePath = strPath; }
		public string Name { get; }
		public string FilePath { get; }
		public void Close() { }
	}

	public class Resources : Java.Lang.Object
	{
		public Android.Graphics.Drawables.Drawable GetDrawable(int intId)
		{
			// Any id yields a new blank Drawable carrying that id. Android throws
			// Resources.NotFoundException for an id with no resource.
			return new Android.Graphics.Drawables.Drawable { ResourceId = intId };
		}

		public Android.Util.DisplayMetrics DisplayMetrics { get; } = new Android.Util.DisplayMetrics();
	}

	public class Configuration : Java.Lang.Object { }
}

namespace Android.Util
{
	public class DisplayMetrics : Java.Lang.Object
	{
		/// <summary>
		/// Fixed at 1 unless set, rather than read from the screen as on a device.
		/// </summary>
		public float Density { get; set; } = 1f;
	}
}
