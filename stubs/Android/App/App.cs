// Stand-in: Android.App (activities, the application context, manifest attributes). An activity
// started here is created and run on the device stand-in's main thread (see Host/AndroidDevice.cs).
using System;
using System.Collections.Generic;
using Android.Content;
using Android.OS;
using Android.StandIn;
using Android.Views;

namespace Android.App
{
	/// <summary>The application; Context is the app-wide context.</summary>
	public class Application : ContextWrapper
	{
		private static Context ms_ctxContext;

		/// <summary>The application context of the running app.</summary>
		public static Context Context
		{
			get { return ms_ctxContext ??= new Application(); }
		}
	}

	/// <summary>An activity: a screen with a lifecycle.</summary>
	public class Activity : ContextWrapper
	{
		#region Properties

		public Intent Intent { get; set; }
		public Window Window { get; } = new Window();
		public View CurrentFocus { get; internal set; }
		public bool IsFinishing { get; private set; }

		/// <summary>The activity last created on this device.</summary>
		public static Activity Current { get; private set; }

		#endregion

		#region Lifecycle

		protected virtual void OnCreate(Bundle savedInstanceState) { }
		protected virtual void OnStart() { }
		protected virtual void OnResume() { }
		protected virtual void OnPause() { }
		protected virtual void OnStop() { }
		protected virtual void OnDestroy() { }
		public virtual void OnUserInteraction() { }
		public virtual void OnBackPressed() { }
		public virtual void OnRequestPermissionsResult(int requestCode, string[] permissions, Android.Content.PM.Permission[] grantResults) { }

		public void Finish()
		{
			IsFinishing = true;
		}

		public void FinishAndRemoveTask()
		{
			Finish();
		}

		public void RunOnUiThread(Action actAction)
		{
			AndroidDevice.BeginInvokeOnMainThread(actAction);
		}

		/// <summary>
		/// Starts an activity of the given type for an intent as the system does, on the main thread:
		/// the activity in front is paused (and, if it is NoHistory, stopped and destroyed), then the
		/// new one is created and gets OnCreate, OnStart and OnResume. Returns when that has run.
		/// </summary>
		public static Activity Launch(Type tActivity, Intent intent)
		{
			Activity actActivity = null;
			AndroidDevice.InvokeOnMainThread(() =>
			{
				Activity actPrevious = Current;
				if (actPrevious != null && !actPrevious.IsFinishing)
				{
					actPrevious.OnPause();
					ActivityAttribute aaPrevious = (ActivityAttribute)Attribute.GetCustomAttribute(actPrevious.GetType(), typeof(ActivityAttribute));
					if (aaPrevious != null && aaPrevious.NoHistory)
					{
						actPrevious.OnStop();
						actPrevious.OnDestroy();
						actPrevious.Finish();
					}
				}
				actActivity = (Activity)System.Activator.CreateInstance(tActivity);
				actActivity.Intent = intent ?? new Intent();
				Current = actActivity;
				actActivity.OnCreate(null);
				actActivity.OnStart();
				actActivity.OnResume();
			});
			return actActivity;
		}

		/// <summary>
		/// Starts the app as the launcher does: the assembly's activity marked MainLauncher, with an
		/// ACTION_MAIN intent carrying the given extras (e.g. android.intent.extra.TEXT).
		/// </summary>
		public static Activity StartMainLauncher(System.Reflection.Assembly aApp, IDictionary<string, string> dicExtras = null)
		{
			foreach (Type tType in aApp.GetTypes())
			{
				var aaActivity = (ActivityAttribute)Attribute.GetCustomAttribute(tType, typeof(ActivityAttribute));
				if (aaActivity != null && aaActivity.MainLauncher)
				{
					var intentMain = new Intent(Intent.ActionMain);
					if (dicExtras != null)
						foreach (var kvp in dicExtras)
							intentMain.PutExtra(kvp.Key, kvp.Value);
					AndroidDevice.OnActivityStarted(intentMain);
					return Launch(tType, intentMain);
				}
			}
			throw new InvalidOperationException("No MainLauncher activity in " + aApp.GetName().Name);
		}

		/// <summary>Pauses, stops and destroys the activity on the main thread, as the system does when it goes away.</summary>
		public void Close()
		{
			AndroidDevice.InvokeOnMainThread(() =>
			{
				OnPause();
				OnStop();
				OnDestroy();
				Finish();
			});
		}

		/// <summary>Pauses and resumes the activity on the main thread (the user left the app and came back).</summary>
		public void PauseAndResume()
		{
			AndroidDevice.InvokeOnMainThread(() =>
			{
				OnPause();
				OnResume();
			});
		}

		/// <summary>Forwards a touch to OnUserInteraction on the main thread, as the system does.</summary>
		public void Touch()
		{
			AndroidDevice.InvokeOnMainThread(OnUserInteraction);
		}

		#endregion
	}

	/// <summary>A dialog stand-in (nothing shown).</summary>
	public class Dialog : Java.Lang.Object { }

	#region Manifest attributes

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class ActivityAttribute : Attribute
	{
		public string Label { get; set; }
		public string Icon { get; set; }
		public string Theme { get; set; }
		public bool MainLauncher { get; set; }
		public bool NoHistory { get; set; }
		public bool Exported { get; set; }
		public string Name { get; set; }
		public Android.Content.PM.ConfigChanges ConfigurationChanges { get; set; }
		public Android.Content.PM.ScreenOrientation ScreenOrientation { get; set; }
		public Android.Content.PM.LaunchMode LaunchMode { get; set; }
	}

	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Assembly, AllowMultiple = true)]
	public sealed class MetaDataAttribute : Attribute
	{
		public MetaDataAttribute(string strName) { Name = strName; }
		public string Name { get; }
		public string Resource { get; set; }
		public string Value { get; set; }
	}

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class ContentProviderAttribute : Attribute
	{
		public ContentProviderAttribute(string[] astrAuthorities) { Authorities = astrAuthorities; }
		public string[] Authorities { get; }
		public string Name { get; set; }
		public bool Exported { get; set; }
		public bool GrantUriPermissions { get; set; }
	}

	[AttributeUsage(AttributeTargets.Class)]
	public sealed class ApplicationAttribute : Attribute
	{
		public string Label { get; set; }
		public string Icon { get; set; }
		public string Theme { get; set; }
	}

	[AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
	public sealed class IntentFilterAttribute : Attribute
	{
		public IntentFilterAttribute(string[] astrActions) { Actions = astrActions; }
		public string[] Actions { get; }
		public string[] Categories { get; set; }
		public string DataMimeType { get; set; }
	}

	#endregion
}

namespace Android.Runtime
{
	/// <summary>Generated resource ids are used as they are; nothing to update off-device.</summary>
	public static class ResourceIdManager
	{
		public static void UpdateIdValues() { }
	}

	[AttributeUsage(AttributeTargets.Parameter | AttributeTargets.ReturnValue)]
	public sealed class GeneratedEnumAttribute : Attribute { }

	[AttributeUsage(AttributeTargets.All)]
	public sealed class PreserveAttribute : Attribute
	{
		public bool AllMembers { get; set; }
		public bool Conditional { get; set; }
	}

	[AttributeUsage(AttributeTargets.All)]
	public sealed class RegisterAttribute : Attribute
	{
		public RegisterAttribute(string strName) { Name = strName; }
		public string Name { get; }
	}
}

namespace Android
{
	public static class Manifest
	{
		public static class Permission
		{
			public const string Bluetooth = "android.permission.BLUETOOTH";
			public const string BluetoothAdmin = "android.permission.BLUETOOTH_ADMIN";
			public const string Camera = "android.permission.CAMERA";
			public const string ReadExternalStorage = "android.permission.READ_EXTERNAL_STORAGE";
			public const string WriteExternalStorage = "android.permission.WRITE_EXTERNAL_STORAGE";
			public const string ReadPhoneState = "android.permission.READ_PHONE_STATE";
			public const string RequestInstallPackages = "android.permission.REQUEST_INSTALL_PACKAGES";
		}
	}
}
