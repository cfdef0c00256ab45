// Stand-in: the hand-held device itself. There is no Android device here, so this class holds what a
// device would: its storage (a folder, VALTATIA_ANDROID_ROOT or <temp>/valtatia-android), its identity
// (AndroidDevice.settings beside the assembly), the installed app's package, the activities started,
// the sounds played, the clipboard, the files a user would pick, the answers a user would give to
// alerts, and one main (UI) thread that runs posted work in order.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Android.Content;

namespace Android.StandIn
{
	/// <summary>
	/// The device the app runs on. Tests and the host example read and set its state.
	/// </summary>
	public static class AndroidDevice
	{
		#region Fields

		private static readonly object m_objLock = new object();
		private static Dictionary<string, string> m_dicSettings;
		private static string m_strRoot;
		private static MainThreadLoop m_mtlMain;

		#endregion

		#region Settings

		/// <summary>
		/// The device's own settings: AndroidDevice.settings (key=value lines) beside this assembly,
		/// then the same file in the storage root, later lines winning.
		/// </summary>
		private static Dictionary<string, string> Settings
		{
			get
			{
				lock (m_objLock)
				{
					if (m_dicSettings == null)
					{
						m_dicSettings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
						ReadSettings(Path.Combine(AppContext.BaseDirectory, "AndroidDevice.settings"));
						ReadSettings(Path.Combine(Root, "AndroidDevice.settings"));
					}
					return m_dicSettings;
				}
			}
		}

		private static void ReadSettings(string strFile)
		{
			if (!File.Exists(strFile))
				return;
			foreach (string strLine in File.ReadAllLines(strFile))
			{
				string strTrim = strLine.Trim();
				if (strTrim.Length == 0 || strTrim.StartsWith("#"))
					continue;
				int intEq = strTrim.IndexOf('=');
				if (intEq > 0)
					m_dicSettings[strTrim.Substring(0, intEq).Trim()] = strTrim.Substring(intEq + 1).Trim();
			}
		}

		/// <summary>Reads one device setting, or the default when it is not set.</summary>
		public static string GetSetting(string strKey, string strDefault = null)
		{
			return Settings.TryGetValue(strKey, out string strValue) ? strValue : strDefault;
		}

		/// <summary>Sets one device setting for this run.</summary>
		public static void SetSetting(string strKey, string strValue)
		{
			lock (m_objLock)
				Settings[strKey] = strValue;
		}

		#endregion

		#region Storage

		/// <summary>The folder that stands for the device's storage.</summary>
		public static string Root
		{
			get
			{
				if (m_strRoot == null)
				{
					string strRoot = System.Environment.GetEnvironmentVariable("VALTATIA_ANDROID_ROOT");
					if (string.IsNullOrEmpty(strRoot))
						strRoot = Path.Combine(Path.GetTempPath(), "valtatia-android");
					Directory.CreateDirectory(strRoot);
					m_strRoot = strRoot;
				}
				return m_strRoot;
			}
			set
			{
				lock (m_objLock)
				{
					m_strRoot = value;
					m_dicSettings = null;
					if (value != null)
						Directory.CreateDirectory(value);
				}
			}
		}

		/// <summary>The shared (external) storage, /sdcard on a device, with its standard Download folder.</summary>
		public static string ExternalStorage
		{
			get
			{
				string strPath = Path.Combine(Root, "sdcard");
				EnsureDir(Path.Combine(strPath, "Download"));
				return strPath;
			}
		}

		/// <summary>The app's private data folder, /data/data/&lt;package&gt; on a device.</summary>
		public static string DataDir => EnsureDir(Path.Combine(Root, "data", "data", PackageName));

		/// <summary>The app's cache folder.</summary>
		public static string CacheDir => EnsureDir(Path.Combine(DataDir, "cache"));

		/// <summary>The app's files folder.</summary>
		public static string FilesDir => EnsureDir(Path.Combine(DataDir, "files"));

		private static string EnsureDir(string strPath)
		{
			Directory.CreateDirectory(strPath);
			return strPath;
		}

		#endregion

		#region Identity

		public static string AndroidId => GetSetting("AndroidId", "0000000000000000");
		public static string Model => GetSetting("Model", "Stand-in");
		public static string Manufacturer => GetSetting("Manufacturer", "Stand-in");
		public static string Serial => GetSetting("Serial", "unknown");
		public static int SdkInt => int.Parse(GetSetting("SdkInt", "29"));
		public static string PackageName => GetSetting("PackageName", "com.valtatia.pcs.mobile");
		public static long VersionCode => long.Parse(GetSetting("VersionCode", "1"));
		public static string VersionName => GetSetting("VersionName", "1.0");
		public static string AppName => GetSetting("AppName", "PCS Mobile");

		/// <summary>Packages installed on the device (setting InstalledPackages, comma separated).</summary>
		public static string[] InstalledPackages => SplitList(GetSetting("InstalledPackages", ""));

		/// <summary>System shared libraries on the device (setting SharedLibraries, comma separated).</summary>
		public static string[] SharedLibraries => SplitList(GetSetting("SharedLibraries", ""));

		private static string[] SplitList(string strList)
		{
			return strList.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
		}

		/// <summary>Whether the device has an internet connection (setting Network: Internet, Local, None).</summary>
		public static string Network => GetSetting("Network", "Internet");

		/// <summary>Whether the user grants a permission when asked (setting DeniedPermissions, comma separated names).</summary>
		public static bool IsPermissionGranted(string strPermission)
		{
			return Array.IndexOf(SplitList(GetSetting("DeniedPermissions", "")), strPermission) < 0;
		}

		#endregion

		#region What happened on the device

		/// <summary>Every intent passed to StartActivity, in order.</summary>
		public static List<Intent> StartedActivities { get; } = new List<Intent>();

		/// <summary>Raised when an activity is started.</summary>
		public static event Action<Intent> ActivityStarted;

		internal static void OnActivityStarted(Intent intent)
		{
			lock (StartedActivities)
				StartedActivities.Add(intent);
			ActivityStarted?.Invoke(intent);
		}

		/// <summary>Every sound the app played (asset names), recorded rather than played.</summary>
		public static List<string> SoundsPlayed { get; } = new List<string>();

		/// <summary>The device clipboard.</summary>
		public static string ClipboardText { get; set; }

		/// <summary>Files the user will pick next (photos, documents), full paths; empty = the user cancels.</summary>
		public static ConcurrentQueue<string> FilesToPick { get; } = new ConcurrentQueue<string>();

		/// <summary>Alerts and action sheets shown (title + message or buttons).</summary>
		public static List<string> AlertsShown { get; } = new List<string>();

		/// <summary>
		/// The user's next answers to alerts (bool, true = accept) and action sheets (button text);
		/// none queued: an alert is answered with cancel, an action sheet with its cancel button.
		/// </summary>
		public static ConcurrentQueue<object> AlertAnswers { get; } = new ConcurrentQueue<object>();

		/// <summary>Broadcast receivers registered through a Context.</summary>
		internal static List<Tuple<BroadcastReceiver, IntentFilter>> Receivers { get; } = new List<Tuple<BroadcastReceiver, IntentFilter>>();

		/// <summary>Sends a broadcast to each registered receiver whose filter names its action.</summary>
		public static void SendBroadcast(Intent intent)
		{
			Tuple<BroadcastReceiver, IntentFilter>[] atReceivers;
			lock (Receivers)
				atReceivers = Receivers.ToArray();
			foreach (var tReceiver in atReceivers)
				if (tReceiver.Item2.HasAction(intent.Action))
					tReceiver.Item1.OnReceive(App.Application.Context, intent);
		}

		/// <summary>Forgets what happened (activities, sounds, alerts, receivers) and the settings read.</summary>
		public static void Reset()
		{
			lock (StartedActivities)
				StartedActivities.Clear();
			SoundsPlayed.Clear();
			AlertsShown.Clear();
			while (AlertAnswers.TryDequeue(out _)) { }
			while (FilesToPick.TryDequeue(out _)) { }
			lock (Receivers)
				Receivers.Clear();
			ClipboardText = null;
			lock (m_objLock)
				m_dicSettings = null;
		}

		#endregion

		#region Main thread

		private static MainThreadLoop MainLoop
		{
			get
			{
				lock (m_objLock)
					return m_mtlMain ??= new MainThreadLoop();
			}
		}

		/// <summary>True on the device's main (UI) thread.</summary>
		public static bool IsMainThread => MainLoop.IsCurrent;

		/// <summary>Queues work on the main thread.</summary>
		public static void BeginInvokeOnMainThread(Action actWork)
		{
			MainLoop.Post(actWork);
		}

		/// <summary>Runs work on the main thread and waits until it is done.</summary>
		public static void InvokeOnMainThread(Action actWork)
		{
			if (IsMainThread)
			{
				actWork();
				return;
			}
			var tcsDone = new TaskCompletionSource<bool>();
			MainLoop.Post(() =>
			{
				try { actWork(); tcsDone.SetResult(true); }
				catch (Exception ex) { tcsDone.SetException(ex); }
			});
			tcsDone.Task.GetAwaiter().GetResult();
		}

		/// <summary>Waits until everything posted to the main thread so far has run.</summary>
		public static void DrainMainThread()
		{
			InvokeOnMainThread(() => { });
		}

		/// <summary>
		/// One thread that runs posted work in order, with a synchronization context so awaits on it
		/// come back to it, as on a device's UI thread.
		/// </summary>
		private class MainThreadLoop : SynchronizationContext
		{
			private readonly BlockingCollection<Action> m_bcWork = new BlockingCollection<Action>();
			private readonly Thread m_thThread;

			public MainThreadLoop()
			{
				m_thThread = new Thread(Run) { IsBackground = true, Name = "Android main" };
				m_thThread.Start();
			}

			public bool IsCurrent => Thread.CurrentThread == m_thThread;

			public void Post(Action actWork)
			{
				m_bcWork.Add(actWork);
			}

			public override void Post(SendOrPostCallback d, object state)
			{
				Post(() => d(state));
			}

			public override void Send(SendOrPostCallback d, object state)
			{
				InvokeOnMainThread(() => d(state));
			}

			private void Run()
			{
				SynchronizationContext.SetSynchronizationContext(this);
				foreach (Action actWork in m_bcWork.GetConsumingEnumerable())
				{
					try
					{
						actWork();
					}
					catch (Exception ex)
					{
						// As on a device, an exception on the main thread is unhandled.
						UnhandledOnMainThread?.Invoke(ex);
						if (UnhandledOnMainThread == null)
							Console.Error.WriteLine("Unhandled exception on the main thread: " + ex);
					}
				}
			}
		}

		/// <summary>Raised with an exception thrown by work on the main thread.</summary>
		public static event Action<Exception> UnhandledOnMainThread;

		#endregion
	}
}
