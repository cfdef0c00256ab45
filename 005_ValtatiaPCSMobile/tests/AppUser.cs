using System;
using System.Linq;
using Android.StandIn;
using FreshMvvm;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// What a user does to reach a job: starts the app as MainActivity does (Download Data first, so the
	/// rows a test made in the SQL Server stand-in reach the local cache), logs in through the login
	/// command (operator 12 of StartFixture), opens a screen on the main container as its menu pushes
	/// it, and scans with the device's hardware scanner. The licence stand-in refuses, so the menu's
	/// buttons stay disabled: screens are pushed as the menu's own command pushes them.
	/// </summary>
	static class AppUser
	{
		/// <summary>Runs the main thread until the condition holds, at most the given seconds.</summary>
		public static void WaitFor(Func<bool> fnCondition, int intSeconds = 10)
		{
			DateTime dtEnd = DateTime.UtcNow.AddSeconds(intSeconds);
			do
			{
				AndroidDevice.DrainMainThread();
				if (fnCondition())
					return;
				System.Threading.Thread.Sleep(20);
			}
			while (DateTime.UtcNow < dtEnd);
		}

		/// <summary>What the operator does happens on the main thread, as on a device.</summary>
		public static void OnMain(Action actWork)
		{
			AndroidDevice.InvokeOnMainThread(actWork);
		}

		public static FreshNavigationContainer Main => (FreshNavigationContainer)FreshIOC.Container.Resolve<IFreshNavigationService>(MyNavigationContainerNames.MainContainer);

		/// <summary>The page on top of the main container.</summary>
		public static Page Page => Main.Navigation.NavigationStack.Last();

		/// <summary>
		/// Starts the app on the fixture's databases, downloads the data and logs in; returns once the
		/// main menu shows and the hardware scanner is open.
		/// </summary>
		public static App Login(DataFixture dfFixture)
		{
			AndroidDevice.Reset();
			FreshPageModelResolver.PageModelMapper = new MyFreshPageModelMapper();
			AppSettings.Instance.SQLConnectionString = dfFixture.PcsConnection;
			AppSettings.Instance.SQLSMSConnectionString = dfFixture.SmsConnection;
			AppSettings.Instance.DownloadedDate = DateTime.MinValue;
			App appApp = null;
			OnMain(() =>
			{
				appApp = new App();
				global::Xamarin.Forms.Platform.Android.Platform.Attach(appApp);
				appApp.SendStart();
			});
			FreshNavigationContainer fncLogin = null;
			WaitFor(() => (fncLogin = appApp.MainPage as FreshNavigationContainer) != null && fncLogin.CurrentPage.BindingContext is DownloadPageModel dpmDownload && dpmDownload.SyncFinished, 60);
			DownloadPageModel dpmDone = Assert.IsType<DownloadPageModel>(fncLogin.CurrentPage.BindingContext);
			Assert.Equal("Download complete.", dpmDone.SyncStatus);
			OnMain(() => dpmDone.CloseCommand.Execute(null));
			WaitFor(() => fncLogin.CurrentPage is LogonPage);
			LogonPageModel lpmLogon = Assert.IsType<LogonPageModel>(fncLogin.CurrentPage.BindingContext);
			lpmLogon.OperatorCode = "12";
			lpmLogon.OperatorPassword = "pw12";
			OnMain(() => lpmLogon.LoginCommand.Execute(null));
			WaitFor(() => appApp.MainPage == Main && ScannerHardware.OpenReaders > 0);
			Assert.Same(Main, appApp.MainPage);
			return appApp;
		}

		/// <summary>
		/// Opens a screen as the main menu does; returns its page model once its page shows and has
		/// loaded (the scanner is off while a screen loads).
		/// </summary>
		public static TPageModel Open<TPageModel>(object objData = null) where TPageModel : FreshBasePageModel
		{
			FreshBasePageModel fbpMenu = (FreshBasePageModel)Main.RootPage.BindingContext;
			OnMain(() => _ = fbpMenu.CoreMethods.PushPageModel<TPageModel>(objData, false, true));
			WaitFor(() => Page.BindingContext is TPageModel);
			Loaded();
			return Assert.IsType<TPageModel>(Page.BindingContext);
		}

		/// <summary>
		/// Waits until the screen on top has loaded: while a screen loads (ScreenLoading) its scanner
		/// is off, so a tap or scan before that would be lost.
		/// </summary>
		public static void Loaded()
		{
			WaitFor(() => !(Page.BindingContext is BasePageModel bpmLoading && bpmLoading.IsBusy));
		}

		/// <summary>
		/// Pulls the trigger over a label: the barcode goes through the open scanner's vendor SDK
		/// (symbology as ScannerHardware names it) to the screen on top.
		/// </summary>
		public static void Scan(string strBarcode, string strSymbology = "GS1_128")
		{
			WaitFor(() => ScannerHardware.OpenReaders > 0);
			Loaded();
			// as the host settles: a screen drops a scan until its handler of the last one has returned,
			// a moment after its loading ended
			System.Threading.Thread.Sleep(100);
			Assert.True(ScannerHardware.Feed(strBarcode, strSymbology), "no scanner is open");
			AndroidDevice.DrainMainThread();
		}
	}
}
