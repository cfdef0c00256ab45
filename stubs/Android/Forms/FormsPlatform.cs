// Stand-in: Xamarin.Forms' Android platform (Xamarin.Forms.Platform.Android) off-device. Forms.Init
// gives Xamarin.Forms its platform services (main-thread dispatch on the device stand-in's main
// thread, timers, ticker, named sizes and colours, system resources, isolated storage under the app's
// data folder) and answers alerts, action sheets and prompts through the host (AndroidDevice.
// AlertAnswers), so `new App()`, pages, bindings and navigation run. FormsAppCompatActivity loads the
// application and forwards the activity lifecycle; renderers are plain views fed by their element.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Android.Content;
using Android.OS;
using Android.StandIn;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Platform.Android;

namespace Xamarin.Forms
{
	/// <summary>Names the renderer for an element type, as the platform assembly's attribute does.</summary>
	[AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
	public sealed class ExportRendererAttribute : HandlerAttribute
	{
		public ExportRendererAttribute(Type handler, Type target) : base(handler, target)
		{
			Handler = handler;
			Target = target;
		}

		public Type Handler { get; }
		public Type Target { get; }
	}

	/// <summary>Starts Xamarin.Forms on the device stand-in.</summary>
	public static class Forms
	{
		private static readonly object ms_objSubscriber = new object();

		public static bool IsInitialized { get; private set; }

		[Obsolete("Context is obsolete as of version 2.5. Please use a local context instead.")]
		public static Context Context { get; private set; }

		public static void Init(Context ctxActivity, Bundle bBundle)
		{
			Context = ctxActivity;
			if (IsInitialized)
				return;
			Device.PlatformServices = new AndroidPlatformServices();
			Device.Info = new AndroidDeviceInfo();
			// The idiom is fixed at Phone here, whereas Xamarin.Forms on a device chooses Tablet
			// when the screen is wide enough.
			Device.SetIdiom(TargetIdiom.Phone);
			DependencyService.Register<ISystemResourcesProvider, SystemResourcesProvider>();
			Ticker.SetDefault(new AndroidTicker());
			SubscribeDialogs();
			IsInitialized = true;
		}

		#region Alerts, action sheets, prompts

		/// <summary>Pages send their dialogs by message; the host answers them in order.</summary>
		private static void SubscribeDialogs()
		{
			MessagingCenter.Subscribe<Page, AlertArguments>(ms_objSubscriber, "Xamarin.SendAlert", (pPage, aaArgs) =>
			{
				lock (AndroidDevice.AlertsShown)
					AndroidDevice.AlertsShown.Add(aaArgs.Title + ": " + aaArgs.Message);
				// No dialog is shown; the next queued answer is taken instead. A queued bool is
				// the result. Any other queued object is consumed and, like an empty queue, gives
				// true only when the alert has an accept button and no cancel button.
				bool blnResult = AndroidDevice.AlertAnswers.TryDequeue(out object objAnswer) && objAnswer is bool b ? b : aaArgs.Accept != null && aaArgs.Cancel == null;
				aaArgs.SetResult(blnResult);
			});
			MessagingCenter.Subscribe<Page, ActionSheetArguments>(ms_objSubscriber, "Xamarin.ShowActionSheet", (pPage, asaArgs) =>
			{
				lock (AndroidDevice.AlertsShown)
					AndroidDevice.AlertsShown.Add(asaArgs.Title + ": " + string.Join("|", asaArgs.Buttons ?? Enumerable.Empty<string>()));
				// A queued answer that is not a string gives null. An empty queue picks the cancel
				// button, where a device would wait for the user's tap.
				string strResult = AndroidDevice.AlertAnswers.TryDequeue(out object objAnswer) ? objAnswer as string : asaArgs.Cancel;
				asaArgs.SetResult(strResult);
			});
			MessagingCenter.Subscribe<Page, PromptArguments>(ms_objSubscriber, "Xamarin.SendPrompt", (pPage, paArgs) =>
			{
				lock (AndroidDevice.AlertsShown)
					AndroidDevice.AlertsShown.Add(paArgs.Title + ": " + paArgs.Message);
				// An empty queue or a queued answer that is not a string gives null, the same
				// result a cancelled prompt gives.
				string strResult = AndroidDevice.AlertAnswers.TryDequeue(out object objAnswer) ? objAnswer as string : null;
				paArgs.SetResult(strResult);
			});
		}

		#endregion

		#region Platform services

		private class AndroidPlatformServices : IPlatformServices
		{
			public bool IsInvokeRequired => !AndroidDevice.IsMainThread;

			public string RuntimePlatform => Device.Android;

			/// <summary>
			/// Always Light here, whereas Xamarin.Forms reads the device's night-mode setting.
			/// </summary>
			public OSAppTheme RequestedTheme => OSAppTheme.Light;

			public void BeginInvokeOnMainThread(Action actAction) => AndroidDevice.BeginInvokeOnMainThread(actAction);

			public Ticker CreateTicker() => new AndroidTicker();

			public Assembly[] GetAssemblies() => AppDomain.CurrentDomain.GetAssemblies();

			public string GetHash(string strInput) => GetMD5Hash(strInput);

			public string GetMD5Hash(string strInput)
			{
				byte[] abytHash = MD5.HashData(Encoding.UTF8.GetBytes(strInput));
				return string.Concat(abytHash.Select(b => b.ToString("x2")));
			}

			/// <summary>Android's text sizes (sp) for Forms' named sizes.</summary>
			public double GetNamedSize(NamedSize nsSize, Type tTarget, bool blnUseOldSizes)
			{
				switch (nsSize)
				{
					case NamedSize.Micro: return 10;
					case NamedSize.Small: return 14;
					case NamedSize.Medium: return 17;
					case NamedSize.Large: return 22;
					case NamedSize.Body: return 16;
					case NamedSize.Caption: return 12;
					case NamedSize.Header: return 96;
					case NamedSize.Subtitle: return 16;
					case NamedSize.Title: return 24;
					default: return 14;
				}
			}

			public Color GetNamedColor(string strName) => Color.Default;

			public async Task<Stream> GetStreamAsync(Uri uUri, CancellationToken ctCancel)
			{
				using (var hcClient = new HttpClient())
				{
					byte[] abytData = await hcClient.GetByteArrayAsync(uUri, ctCancel);
					return new MemoryStream(abytData);
				}
			}

			public IIsolatedStorageFile GetUserStoreForApplication() => new IsolatedStorageFolder(AndroidDevice.FilesDir);

			public void OpenUriAction(Uri uUri)
			{
				Android.App.Application.Context.StartActivity(new Intent(Intent.ActionView, Android.Net.Uri.Parse(uUri.AbsoluteUri)));
			}

			public void StartTimer(TimeSpan tsInterval, Func<bool> fnCallback)
			{
				Timer tTimer = null;
				tTimer = new Timer(_ =>
				{
					AndroidDevice.BeginInvokeOnMainThread(() =>
					{
						if (!fnCallback())
							tTimer.Dispose();
						else
							tTimer.Change(tsInterval, Timeout.InfiniteTimeSpan);
					});
				}, null, tsInterval, Timeout.InfiniteTimeSpan);
			}

			public void QuitApplication()
			{
				(Context as Android.App.Activity)?.FinishAndRemoveTask();
			}

			public SizeRequest GetNativeSize(VisualElement veView, double dblWidth, double dblHeight)
			{
				// This is a fixed guess capped at 100 by 40 units, whereas Xamarin.Forms measures
				// the native view.
				return new SizeRequest(new Size(Math.Min(dblWidth, 100), Math.Min(dblHeight, 40)));
			}
		}

		/// <summary>Animation ticks every 16 ms on the main thread.</summary>
		private class AndroidTicker : Ticker
		{
			private Timer m_tTimer;

			protected override void EnableTimer()
			{
				m_tTimer = new Timer(_ => AndroidDevice.BeginInvokeOnMainThread(() => SendSignals()), null, 16, 16);
			}

			protected override void DisableTimer()
			{
				m_tTimer?.Dispose();
				m_tTimer = null;
			}
		}

		private class AndroidDeviceInfo : Internals.DeviceInfo
		{
			/// <summary>
			/// The screen is fixed at 720 by 1280 pixels with a scaling factor of 2; on a device
			/// these values come from the display metrics.
			/// </summary>
			public override Size PixelScreenSize => new Size(720, 1280);
			public override Size ScaledScreenSize => new Size(360, 640);
			public override double ScalingFactor => 2;
		}

		private class SystemResourcesProvider : ISystemResourcesProvider
		{
			public IResourceDictionary GetSystemResources()
			{
				var rdResources = new ResourceDictionary();
				// Each system style here is an empty Label style, without the font sizes and
				// colours Xamarin.Forms takes from the Android theme.
				rdResources[Device.Styles.TitleStyleKey] = new Style(typeof(Label));
				rdResources[Device.Styles.SubtitleStyleKey] = new Style(typeof(Label));
				rdResources[Device.Styles.BodyStyleKey] = new Style(typeof(Label));
				rdResources[Device.Styles.CaptionStyleKey] = new Style(typeof(Label));
				rdResources[Device.Styles.ListItemTextStyleKey] = new Style(typeof(Label));
				rdResources[Device.Styles.ListItemDetailTextStyleKey] = new Style(typeof(Label));
				return rdResources;
			}
		}

		private class IsolatedStorageFolder : IIsolatedStorageFile
		{
			private readonly string m_strRoot;
			public IsolatedStorageFolder(string strRoot) { m_strRoot = strRoot; }
			private string Full(string strPath) => Path.Combine(m_strRoot, strPath);

			public Task CreateDirectoryAsync(string strPath) { Directory.CreateDirectory(Full(strPath)); return Task.CompletedTask; }
			public Task<bool> GetDirectoryExistsAsync(string strPath) => Task.FromResult(Directory.Exists(Full(strPath)));
			public Task<bool> GetFileExistsAsync(string strPath) => Task.FromResult(File.Exists(Full(strPath)));
			public Task<DateTimeOffset> GetLastWriteTimeAsync(string strPath) => Task.FromResult(new DateTimeOffset(File.GetLastWriteTimeUtc(Full(strPath))));
			public Task<Stream> OpenFileAsync(string strPath, FileMode fmMode, FileAccess faAccess) => Task.FromResult<Stream>(new FileStream(Full(strPath), fmMode, faAccess));
			public Task<Stream> OpenFileAsync(string strPath, FileMode fmMode, FileAccess faAccess, FileShare fsShare) => Task.FromResult<Stream>(new FileStream(Full(strPath), fmMode, faAccess, fsShare));
		}

		#endregion
	}
}

namespace Xamarin.Forms.Platform.Android
{
	/// <summary>The activity that hosts a Forms application.</summary>
	public class FormsAppCompatActivity : AndroidX.AppCompat.App.AppCompatActivity
	{
		public static int TabLayoutResource { get; set; }
		public static int ToolbarResource { get; set; }

		/// <summary>The application this activity loaded.</summary>
		public Application Application { get; private set; }

		protected override void OnCreate(Bundle savedInstanceState)
		{
			base.OnCreate(savedInstanceState);
		}

		/// <summary>Makes the application current and shows its main page.</summary>
		protected void LoadApplication(Application application)
		{
			if (!Forms.IsInitialized)
				throw new InvalidOperationException("Call Forms.Init (Activity, Bundle) before this");
			Application = application ?? throw new ArgumentNullException(nameof(application));
			Xamarin.Forms.Application.Current = application;
			Platform.Attach(application);
		}

		protected override void OnStart()
		{
			base.OnStart();
			Application?.SendStart();
			if (Application?.MainPage is Page pPage)
				pPage.SendAppearing();
		}

		protected override void OnPause()
		{
			Application?.SendSleep();
			base.OnPause();
		}

		protected override void OnResume()
		{
			base.OnResume();
		}

		protected override void OnStop()
		{
			base.OnStop();
		}

		public override void OnBackPressed()
		{
			Page pPage = Application?.MainPage;
			if (pPage == null || !pPage.SendBackButtonPressed())
				Finish();
		}

		public override void OnRequestPermissionsResult(int requestCode, string[] permissions, global::Android.Content.PM.Permission[] grantResults)
		{
			base.OnRequestPermissionsResult(requestCode, permissions, grantResults);
		}
	}

	public class FormsApplicationActivity : FormsAppCompatActivity { }

	/// <summary>
	/// The platform: makes the application's pages live (IsPlatformEnabled, so their alerts are sent),
	/// sends Appearing/Disappearing as pages are shown and left (main page, navigation, modals), and
	/// creates the renderer exported for an element ([assembly: ExportRenderer]).
	/// </summary>
	public static class Platform
	{
		private static readonly HashSet<NavigationPage> ms_hsNavigationPages = new HashSet<NavigationPage>();
		private static readonly HashSet<Application> ms_hsApplications = new HashSet<Application>();

		/// <summary>
		/// Shows an application on this platform (LoadApplication does this; a host without an
		/// activity calls it itself after Forms.Init).
		/// </summary>
		public static void Attach(Application application)
		{
			if (!ms_hsApplications.Add(application))
				return;
			application.DescendantAdded += (s, e) => Enable(e.Element);
			application.PropertyChanging += (s, e) =>
			{
				if (e.PropertyName == nameof(Application.MainPage))
					application.MainPage?.SendDisappearing();
			};
			application.PropertyChanged += (s, e) =>
			{
				if (e.PropertyName == nameof(Application.MainPage) && application.MainPage != null)
				{
					Enable(application.MainPage);
					application.MainPage.SendAppearing();
				}
			};
			application.ModalPushing += (s, e) => VisiblePage(application)?.SendDisappearing();
			application.ModalPushed += (s, e) =>
			{
				Enable(e.Modal);
				e.Modal.SendAppearing();
			};
			application.ModalPopped += (s, e) =>
			{
				e.Modal.SendDisappearing();
				VisiblePage(application)?.SendAppearing();
			};
			if (application.MainPage != null)
				Enable(application.MainPage);
		}

		/// <summary>The top modal page, else the main page.</summary>
		private static Page VisiblePage(Application application)
		{
			var lstModals = application.MainPage?.Navigation.ModalStack;
			return lstModals != null && lstModals.Count > 0 ? lstModals[lstModals.Count - 1] : application.MainPage;
		}

		/// <summary>Marks an element and its children as shown on the platform.</summary>
		private static void Enable(Element element)
		{
			if (element is VisualElement veElement)
				veElement.IsPlatformEnabled = true;
			if (element is NavigationPage npPage && ms_hsNavigationPages.Add(npPage))
			{
				npPage.Pushed += (s, e) =>
				{
					var lstStack = npPage.Navigation.NavigationStack;
					if (lstStack.Count > 1)
						lstStack[lstStack.Count - 2].SendDisappearing();
					e.Page.SendAppearing();
				};
				npPage.Popped += (s, e) =>
				{
					e.Page.SendDisappearing();
					npPage.CurrentPage?.SendAppearing();
				};
				npPage.PoppedToRoot += (s, e) => npPage.CurrentPage?.SendAppearing();
			}
			foreach (Element elChild in ((IElementController)element).LogicalChildren)
				Enable(elChild);
		}

		public static IVisualElementRenderer CreateRendererWithContext(VisualElement veElement, Context ctxContext)
		{
			Type tElement = veElement.GetType();
			IVisualElementRenderer iverRenderer = null;
			while (tElement != null && iverRenderer == null)
			{
				Type tRenderer = FindRenderer(tElement);
				if (tRenderer != null)
				{
					ConstructorInfo ciWithContext = tRenderer.GetConstructor(new[] { typeof(Context) });
					iverRenderer = (IVisualElementRenderer)(ciWithContext != null ? ciWithContext.Invoke(new object[] { ctxContext }) : Activator.CreateInstance(tRenderer));
				}
				tElement = tElement.BaseType;
			}
			iverRenderer?.SetElement(veElement);
			return iverRenderer;
		}

		/// <summary>The renderer exported last for a type, as registration order decides on a device.</summary>
		private static Type FindRenderer(Type tElement)
		{
			Type tFound = null;
			foreach (Assembly aAssembly in AppDomain.CurrentDomain.GetAssemblies())
			{
				foreach (ExportRendererAttribute eraAttribute in aAssembly.GetCustomAttributes<ExportRendererAttribute>())
				{
					if (eraAttribute.Handler == tElement)
						tFound = eraAttribute.Target;
				}
			}
			return tFound;
		}
	}

	public interface IVisualElementRenderer : IDisposable
	{
		VisualElement Element { get; }
		void SetElement(VisualElement element);
	}

	public class ElementChangedEventArgs<TElement> : EventArgs where TElement : Element
	{
		public ElementChangedEventArgs(TElement oldElement, TElement newElement)
		{
			OldElement = oldElement;
			NewElement = newElement;
		}

		public TElement OldElement { get; }
		public TElement NewElement { get; }
	}

	/// <summary>A renderer: a view that shows an element through a native control.</summary>
	public abstract class ViewRenderer<TView, TNativeView> : global::Android.Views.ViewGroup, IVisualElementRenderer
		where TView : View where TNativeView : global::Android.Views.View
	{
		protected ViewRenderer() : base(global::Android.App.Application.Context) { }
		protected ViewRenderer(Context context) : base(context) { }

		public TView Element { get; private set; }
		public TNativeView Control { get; private set; }
		VisualElement IVisualElementRenderer.Element => Element;

		public global::Android.Content.Res.Resources Resources => (Context ?? global::Android.App.Application.Context).Resources;

		/// <summary>
		/// The control is only stored here, whereas Xamarin.Forms also adds it as a child view of
		/// the renderer.
		/// </summary>
		protected void SetNativeControl(TNativeView control) => Control = control;

		/// <summary>The native control a renderer makes for its element.</summary>
		protected abstract TNativeView CreateNativeControl();

		public void SetElement(VisualElement element)
		{
			TView tOld = Element;
			if (tOld != null)
				tOld.PropertyChanged -= OnElementPropertyChanged;
			Element = (TView)element;
			Element.PropertyChanged += OnElementPropertyChanged;
			OnElementChanged(new ElementChangedEventArgs<TView>(tOld, Element));
		}

		protected virtual void OnElementChanged(ElementChangedEventArgs<TView> e)
		{
			if (e.NewElement != null && Control == null)
				SetNativeControl(CreateNativeControl());
		}

		protected virtual void OnElementPropertyChanged(object sender, PropertyChangedEventArgs e) { }

		protected override void Dispose(bool disposing)
		{
			if (disposing && Element != null)
				Element.PropertyChanged -= OnElementPropertyChanged;
			base.Dispose(disposing);
		}
	}

	/// <summary>The edit box Forms' Android renderers use.</summary>
	public class FormsEditText : global::Android.Widget.EditText
	{
		public FormsEditText(Context context) : base(context) { }
	}

	public class EntryRenderer : ViewRenderer<Entry, FormsEditText>
	{
		/// <summary>Off-device the soft keyboard is never shown on focus unless this says so.</summary>
		private bool HandleKeyboardOnFocus = true;

		[Obsolete("This constructor is obsolete as of version 2.5. Please use EntryRenderer(Context) instead.")]
		public EntryRenderer() { }
		public EntryRenderer(Context context) : base(context) { }

		protected override FormsEditText CreateNativeControl() => new FormsEditText(Context ?? global::Android.App.Application.Context);

		protected override void OnElementChanged(ElementChangedEventArgs<Entry> e)
		{
			base.OnElementChanged(e);
			// Only Text is copied to the control here, and afterwards only Text and focus follow
			// the element; Xamarin.Forms also applies placeholder, colours, font and keyboard
			// settings.
			if (Control != null && e.NewElement != null)
				Control.Text = e.NewElement.Text;
		}

		protected override void OnElementPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			base.OnElementPropertyChanged(sender, e);
			if (e.PropertyName == Entry.TextProperty.PropertyName && Control != null)
				Control.Text = Element.Text;
			else if (e.PropertyName == VisualElement.IsFocusedProperty.PropertyName && Control != null)
			{
				if (Element.IsFocused)
					Control.RequestFocus();
				else
					Control.ClearFocus();
			}
		}

		internal bool ShowsKeyboardOnFocus => HandleKeyboardOnFocus;
	}

	public class EditorRenderer : ViewRenderer<Editor, FormsEditText>
	{
		[Obsolete("This constructor is obsolete as of version 2.5. Please use EditorRenderer(Context) instead.")]
		public EditorRenderer() { }
		public EditorRenderer(Context context) : base(context) { }

		protected override FormsEditText CreateNativeControl() => new FormsEditText(Context ?? global::Android.App.Application.Context);
	}

	public class DatePickerRenderer : ViewRenderer<DatePicker, global::Android.Widget.EditText>
	{
		[Obsolete("This constructor is obsolete as of version 2.5. Please use DatePickerRenderer(Context) instead.")]
		public DatePickerRenderer() { }
		public DatePickerRenderer(Context context) : base(context) { }

		/// <summary>
		/// The stub's control stays empty, whereas Xamarin.Forms shows the formatted date in it and
		/// opens a date dialog when it is tapped.
		/// </summary>
		protected override global::Android.Widget.EditText CreateNativeControl() => new global::Android.Widget.EditText(Context ?? global::Android.App.Application.Context);
	}

	public class PickerRenderer : ViewRenderer<Picker, global::Android.Widget.EditText>
	{
		[Obsolete("This constructor is obsolete as of version 2.5. Please use PickerRenderer(Context) instead.")]
		public PickerRenderer() { }
		public PickerRenderer(Context context) : base(context) { }

		/// <summary>
		/// The stub's control stays empty, whereas Xamarin.Forms shows the selected item in it and
		/// opens a selection dialog when it is tapped.
		/// </summary>
		protected override global::Android.Widget.EditText CreateNativeControl() => new global::Android.Widget.EditText(Context ?? global::Android.App.Application.Context);
	}

	public static class ColorExtensions
	{
		public static global::Android.Graphics.Color ToAndroid(this Color cColor)
		{
			if (cColor.IsDefault)
				return global::Android.Graphics.Color.Transparent;
			return new global::Android.Graphics.Color((byte)(cColor.R * 255), (byte)(cColor.G * 255), (byte)(cColor.B * 255), (byte)(cColor.A * 255));
		}
	}

	public static class ContextExtensions
	{
		/// <summary>Device-independent units to pixels at the device's density.</summary>
		public static float ToPixels(this Context ctxContext, double dblDp)
		{
			return (float)Math.Round(dblDp * ctxContext.Resources.DisplayMetrics.Density);
		}

		public static double FromPixels(this Context ctxContext, double dblPixels)
		{
			return dblPixels / ctxContext.Resources.DisplayMetrics.Density;
		}
	}
}
