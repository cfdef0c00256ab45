// Stand-in: Android.OS, Android.Net, Android.Provider and Android.Media. Build and Settings.Secure
// answer from the device stand-in's settings; Environment names folders under its storage folder;
// MediaPlayer records the sound it would play.
using System;
using System.Collections.Generic;
using System.IO;
using Android.StandIn;

namespace Android.OS
{
	/// <summary>A bundle of named values (an intent's extras, saved state).</summary>
	public class Bundle : Java.Lang.Object
	{
		private readonly Dictionary<string, object> m_dicValues = new Dictionary<string, object>();

		public bool ContainsKey(string strKey) => m_dicValues.ContainsKey(strKey);
		public string GetString(string strKey) => m_dicValues.TryGetValue(strKey, out object o) ? o as string : null;
		public void PutString(string strKey, string strValue) => m_dicValues[strKey] = strValue;
		public object Get(string strKey) => m_dicValues.TryGetValue(strKey, out object o) ? o : null;
		internal void Put(string strKey, object objValue) => m_dicValues[strKey] = objValue;
		public ICollection<string> KeySet() => m_dicValues.Keys;
		public bool IsEmpty => m_dicValues.Count == 0;
	}

	public enum BuildVersionCodes
	{
		GingerbreadMr1 = 10,
		Lollipop = 21,
		M = 23,
		N = 24,
		O = 26,
		P = 28,
		Q = 29,
		R = 30,
	}

	/// <summary>The device's build (model, maker, serial, API level).</summary>
	public static class Build
	{
		public static string Model => AndroidDevice.Model;
		public static string Manufacturer => AndroidDevice.Manufacturer;
		public static string Brand => AndroidDevice.Manufacturer;
		public static string Device => AndroidDevice.Model;

		/// <summary>The serial number; on API 29 and later apps are refused it, as on a device.</summary>
		public static string GetSerial()
		{
			if (AndroidDevice.SdkInt >= 29 && !bool.Parse(AndroidDevice.GetSetting("SerialAllowed", "false")))
				throw new Java.Lang.SecurityException("getSerial: The user does not meet the requirements to access device identifiers.");
			return AndroidDevice.Serial;
		}

		public static class VERSION
		{
			public static BuildVersionCodes SdkInt => (BuildVersionCodes)AndroidDevice.SdkInt;
			public static string Release => AndroidDevice.GetSetting("Release", "10");
		}
	}

	/// <summary>Storage locations under the device stand-in's storage folder.</summary>
	public static class Environment
	{
		public const string DirectoryDownloads = "Download";
		public const string DirectoryDocuments = "Documents";
		public const string DirectoryPictures = "Pictures";

		public static Java.IO.File ExternalStorageDirectory => new Java.IO.File(AndroidDevice.ExternalStorage);

		public static Java.IO.File GetExternalStoragePublicDirectory(string strType)
		{
			string strPath = Path.Combine(AndroidDevice.ExternalStorage, strType);
			Directory.CreateDirectory(strPath);
			return new Java.IO.File(strPath);
		}
	}

	/// <summary>The app process; KillProcess ends the app (raises AndroidDevice-side ProcessKilled).</summary>
	public static class Process
	{
		public static event Action<int> ProcessKilled;

		public static int MyPid() => System.Environment.ProcessId;

		public static void KillProcess(int intPid)
		{
			ProcessKilled?.Invoke(intPid);
		}
	}

	public static class StrictMode
	{
		public static VmPolicy CurrentVmPolicy { get; private set; }

		public static void SetVmPolicy(VmPolicy vpPolicy) => CurrentVmPolicy = vpPolicy;

		public sealed class VmPolicy : Java.Lang.Object
		{
			public sealed class Builder : Java.Lang.Object
			{
				public VmPolicy Build() => new VmPolicy();
			}
		}
	}

	public interface IBinder { }

	public class Handler : Java.Lang.Object
	{
		public Handler() { }
		public Handler(Looper lLooper) { }
		public bool Post(Action actAction) { AndroidDevice.BeginInvokeOnMainThread(actAction); return true; }
	}

	public class Looper : Java.Lang.Object
	{
		public static Looper MainLooper { get; } = new Looper();
	}
}

namespace Java.Lang
{
	public class SecurityException : Exception
	{
		public SecurityException(string strMessage) : base(strMessage) { }
	}
}

namespace Android.Net
{
	/// <summary>A URI (android.net.Uri).</summary>
	public class Uri : Java.Lang.Object
	{
		private readonly string m_strUri;
		private Uri(string strUri) { m_strUri = strUri; }

		public static Uri Parse(string strUri) => new Uri(strUri);
		public static Uri FromFile(Java.IO.File fFile) => new Uri("file://" + fFile.AbsolutePath);

		public string Scheme => m_strUri.Contains(':') ? m_strUri.Substring(0, m_strUri.IndexOf(':')) : null;
		public string Path => System.Uri.TryCreate(m_strUri, UriKind.Absolute, out var u) ? u.AbsolutePath : m_strUri;
		public override string ToString() => m_strUri;
	}
}

namespace Android.Provider
{
	public static class Settings
	{
		public const string ActionApplicationDetailsSettings = "android.settings.APPLICATION_DETAILS_SETTINGS";

		public static class Secure
		{
			public const string AndroidId = "android_id";

			/// <summary>A secure setting: android_id from the device stand-in's settings, others by name.</summary>
			public static string GetString(Android.Content.ContentResolver crResolver, string strName)
			{
				if (strName == AndroidId)
					return AndroidDevice.AndroidId;
				return AndroidDevice.GetSetting(strName);
			}
		}
	}
}

namespace Android.Media
{
	/// <summary>Plays a sound: recorded on the device stand-in (AndroidDevice.SoundsPlayed) rather than played.</summary>
	public class MediaPlayer : Java.Lang.Object
	{
		private string m_strSource;
		private bool m_blnPrepared;

		/// <summary>Raised when playback ends; the stand-in plays nothing, so Start ends it at once.</summary>
		public event EventHandler Completion;

		public void Reset() { m_strSource = null; m_blnPrepared = false; }
		public void SetDataSource(Android.Content.Res.AssetFileDescriptor afdFile) { m_strSource = afdFile.Name; }
		public void SetDataSource(string strPath) { m_strSource = strPath; }

		public void Prepare()
		{
			if (m_strSource == null)
				throw new Java.Lang.IllegalStateException("No data source");
			m_blnPrepared = true;
		}

		public void Start()
		{
			if (!m_blnPrepared)
				throw new Java.Lang.IllegalStateException("Not prepared");
			lock (AndroidDevice.SoundsPlayed)
				AndroidDevice.SoundsPlayed.Add(m_strSource);
			Completion?.Invoke(this, EventArgs.Empty);
		}

		public void Stop() { }
		public void Release() { }
	}
}

namespace Java.Lang
{
	public class IllegalStateException : Exception
	{
		public IllegalStateException(string strMessage) : base(strMessage) { }
	}
}
