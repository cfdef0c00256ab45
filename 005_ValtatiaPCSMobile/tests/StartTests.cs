/*
 * Drives the app's start-up, login, main menu, Download Data, settings pages and auto-logout the
 * way the Android head runs them. StartFixture extends DataFixture: it initialises Forms once,
 * registers a device-info service, and seeds server menu tables, two operators and a product. Each
 * StartTests instance resets recorded device state and the page-model mapper. Tests set the
 * AppSettings values the start path reads, start the app with StartApp, run page-model commands on
 * the main thread through AppUser.OnMain, and poll with AppUser.WaitFor for the resulting page or
 * alert.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using Android.StandIn;
using FreshMvvm;
using Syncfusion.XForms.TabView;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views;
using Xamarin.Forms;
using Xunit;
using static Valtatia.PCS.Mobile.Helpers.TabViewDefiner;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The PCS and SMS databases of DataFixture with two operators, a product and a one-tab menu,
	/// and Forms on the platform stand-in as the Android head starts it.
	/// </summary>
	public class StartFixture : DataFixture, IAsyncLifetime
	{
		/// <summary>
		/// This hides DataFixture.InitializeAsync. Because StartFixture lists IAsyncLifetime again,
		/// xUnit's interface call reaches this method, which runs the base set-up first and then
		/// adds its own.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();
			// Forms may already be initialised in this process, so Init runs only when it has not
			// been.
			if (!Forms.IsInitialized)
				Forms.Init(new Android.App.Activity(), null);
			DependencyService.Register<IDeviceInfo, TestDeviceInfo>();

			using (var scConnection = new WebService.SqlConnection(PcsConnection))
			{
				await scConnection.OpenAsync();
				// The menu tables are the app's own (it creates them when missing).
				if (!DBSQLGeneral.TableExists(scConnection, null, "MobileMenuTab"))
					await MobileMenuTab.CreateTable(scConnection);
				if (!DBSQLGeneral.TableExists(scConnection, null, "MobileMenuItem"))
					await MobileMenuItem.CreateTable(scConnection);
				// One tab id links both seeded menu items to the single tab.
				Guid guiTab = Guid.NewGuid();
				// Emptying both menu tables leaves the seeded 'Tools' tab and its two items as the
				// only server menu rows.
				Run(scConnection, "DELETE FROM [MobileMenuItem]; DELETE FROM [MobileMenuTab];");
				Run(scConnection, "INSERT INTO [MobileMenuTab] VALUES (@ID, 'Tools', 'T', 'Tools', 1, 1, 1)", ("@ID", guiTab));
				Run(scConnection, "INSERT INTO [MobileMenuItem] VALUES (@ID, 'PingTesting', 'Ping Tester', 1, 1, 1, @Tab)", ("@ID", Guid.NewGuid()), ("@Tab", guiTab));
				// 'NoSuchScreen' is an item name that the main-menu test expects to produce a "has
				// no screen" alert.
				Run(scConnection, "INSERT INTO [MobileMenuItem] VALUES (@ID, 'NoSuchScreen', 'Old Screen', 2, 1, 1, @Tab)", ("@ID", Guid.NewGuid()), ("@Tab", guiTab));
				// Operator 12 is active and operator 13 inactive; the download test expects only
				// 12 to reach the local cache.
				Run(scConnection, "INSERT INTO [OPERATOR] ([fldOperatorCode], [fldOperatorName], [fldOperatorPassword], [fldOperatorMaster], [fldOperatorActive]) VALUES (12, 'ANNA', 'pw12', '0', 1), (13, 'GONE', 'pw13', '0', 0)");
				Run(scConnection, "INSERT INTO [PRODUCT] ([fldProductCode], [fldProductEANBarcode], [fldProductDescription], [fldProductCustCode], [fldProductActive]) VALUES ('BEEF1', '9300000000029', 'Beef rump', 'B1', 1)");
			}
		}

		/// <summary>
		/// Runs one statement with named parameters passed as (name, value) tuples, each added
		/// through AddWithValue, and ignores the row count.
		/// </summary>
		internal static void Run(WebService.SqlConnection scConnection, string strSql, params (string, object)[] atParams)
		{
			using (var scCommand = new WebService.SqlCommand(strSql, scConnection))
			{
				foreach (var tParam in atParams)
					scCommand.Parameters.AddWithValue(tParam.Item1, tParam.Item2);
				scCommand.ExecuteNonQuery();
			}
		}
	}

	/// <summary>
	/// Test classes in the "Start" collection share one StartFixture and do not run in parallel
	/// with each other.
	/// </summary>
	[CollectionDefinition("Start")]
	public class StartCollection : ICollectionFixture<StartFixture>
	{
	}

	/// <summary>
	/// The start chain as the Android head runs it (new App(text, settings), App.OnStart, the
	/// loading page), login, the main menu, Download Data, the settings pages and auto-logout. The
	/// licence stand-in refuses, so the login page and the menu stay disabled; what lies behind
	/// them is driven through the page models' own commands.
	/// </summary>
	[Collection("Start")]
	public class StartTests
	{
		readonly StartFixture m_sfFixture;

		/// <summary>
		/// xUnit builds a new instance for every test, so AndroidDevice state, such as AlertsShown,
		/// and the page-model mapper are reset before each test.
		/// </summary>
		public StartTests(StartFixture sfFixture)
		{
			m_sfFixture = sfFixture;
			AndroidDevice.Reset();
			FreshPageModelResolver.PageModelMapper = new MyFreshPageModelMapper();
		}

		#region Helpers
		/// <summary>
		/// Starts the app as MainActivity does and waits for the loading page to hand over.
		/// </summary>
		App StartApp(string strExtra = null, string strSettings = null)
		{
			App appApp = null;
			// The App is built, attached to the Android platform and sent its start on the main
			// thread. The wait then lasts until the loading page has handed MainPage over to a
			// navigation container.
			AppUser.OnMain(() =>
			{
				appApp = new App(strExtra, strSettings);
				global::Xamarin.Forms.Platform.Android.Platform.Attach(appApp);
				appApp.SendStart();
			});
			AppUser.WaitFor(() => appApp.MainPage is FreshNavigationContainer);
			return appApp;
		}

		static FreshNavigationContainer Container(string strName)
		{
			// Navigation containers are looked up by name in FreshIOC; the cast throws if the
			// service under that name is another implementation.
			return (FreshNavigationContainer)FreshIOC.Container.Resolve<IFreshNavigationService>(strName);
		}

		static LogonPageModel Logon()
		{
			// The login container's root page carries the LogonPageModel as its BindingContext.
			return (LogonPageModel)Container(MyNavigationContainerNames.LoginContainer).RootPage.BindingContext;
		}

		async Task CacheOperatorsAsync()
		{
			// Replaces the operators in the app's local database with operator 12 and password
			// pw12 alone, whatever earlier tests left there.
			await App.Database.DeleteAllOperators();
			await App.Database.InsertOperators(new List<Operator> { new Operator { OperatorCode = 12, OperatorName = "ANNA", OperatorPassword = "pw12" } });
		}

		static IEnumerable<Button> Buttons(SfTabItem stiItem)
		{
			// Assumes each tab's content is a ScrollView wrapping a StackLayout of buttons; any
			// other layout makes the casts throw.
			return ((StackLayout)((ScrollView)stiItem.Content).Content).Children.OfType<Button>();
		}
		#endregion Helpers

		[Fact]
		public void Start_WithTheSettingsBundle_SetsTheConnectionStrings()
		{
			// A recent download date keeps the start path away from Download Data.
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			// An old connection string is stored first so the assertions prove the bundle
			// overwrote it.
			AppSettings.Instance.SQLConnectionString = "Data Source=elsewhere;Initial Catalog=Old";
			// The settings bundle is JSON carrying both connection strings, passed to App as its
			// second argument.
			string strSettings = Newtonsoft.Json.JsonConvert.SerializeObject(new { SQLConnectionString = m_sfFixture.PcsConnection, SQLSMSConnectionString = m_sfFixture.SmsConnection });

			StartApp(null, strSettings);

			Assert.Equal(m_sfFixture.PcsConnection, AppSettings.Instance.SQLConnectionString);
			Assert.Equal(m_sfFixture.PcsConnection, MyDeclaration.SQLConnectionString);
			Assert.Equal(m_sfFixture.SmsConnection, MyDeclaration.SQLSMSConnectionString);
		}

		[Fact]
		public void Start_ReachesTheLogonPage_WithLoginDisabled_AsTheLicenceIsRefused()
		{
			AppSettings.Instance.DownloadedDate = DateTime.Now;

			App appApp = StartApp();

			FreshNavigationContainer fncLogin = Container(MyNavigationContainerNames.LoginContainer);
			Assert.Same(fncLogin, appApp.MainPage);
			LogonPage lpPage = Assert.IsType<LogonPage>(fncLogin.CurrentPage);
			Assert.IsType<MainPage>(Container(MyNavigationContainerNames.MainContainer).RootPage);
			LogonPageModel lpmLogon = Assert.IsType<LogonPageModel>(lpPage.BindingContext);
			// The licence check refuses at start, so IsLicense and LicenseActive are false and the
			// message below is shown.
			Assert.False(lpmLogon.IsLicense);
			Assert.False(AppSettings.Instance.LicenseActive);
			Assert.Equal("Your license has expired, new license key required.", lpmLogon.LicenseState);
			// Both the operator-code entry and the Login button in the same StackLayout are
			// disabled.
			Assert.False(lpPage.FindByName<Entry>("txtCode").IsEnabled);
			Assert.False(((StackLayout)lpPage.FindByName<Entry>("txtCode").Parent).Children.OfType<Button>().Single(b => b.Text == "Login").IsEnabled);
		}

		[Fact]
		public void Start_WithNoDataDownloaded_OpensDownloadData()
		{
			// MinValue means no data has been downloaded, which sends the start path to Download
			// Data. The real connection strings let that download finish.
			AppSettings.Instance.DownloadedDate = DateTime.MinValue;
			AppSettings.Instance.SQLConnectionString = m_sfFixture.PcsConnection;
			AppSettings.Instance.SQLSMSConnectionString = m_sfFixture.SmsConnection;

			StartApp();

			FreshNavigationContainer fncLogin = Container(MyNavigationContainerNames.LoginContainer);
			AppUser.WaitFor(() => fncLogin.CurrentPage is DownloadPage);
			DownloadPageModel dpmDownload = Assert.IsType<DownloadPageModel>(fncLogin.CurrentPage.BindingContext);
			// The download may take a while, so the wait passes 30 as its second argument and the
			// assert follows in case the wait ends first.
			AppUser.WaitFor(() => dpmDownload.SyncFinished, 30);
			Assert.True(dpmDownload.SyncFinished);
			// The download page is pushed over the login page, which stays the container's root.
			Assert.IsType<LogonPage>(fncLogin.RootPage);
		}

		[Fact]
		public async Task Login_WithTheRightPassword_ShowsTheMainMenu()
		{
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			App appApp = StartApp();
			await CacheOperatorsAsync();
			LogonPageModel lpmLogon = Logon();

			lpmLogon.OperatorCode = "12";
			lpmLogon.OperatorPassword = "pw12";
			// Login runs through the page model's command, because the page's own Login button is
			// disabled without a licence.
			AppUser.OnMain(() => lpmLogon.LoginCommand.Execute(null));
			AppUser.WaitFor(() => appApp.MainPage == Container(MyNavigationContainerNames.MainContainer));

			Assert.Same(Container(MyNavigationContainerNames.MainContainer), appApp.MainPage);
			Assert.Equal("ANNA", AppSettings.Instance.Operator.OperatorName);
		}

		[Fact]
		public async Task Login_WithAWrongPasswordOrUnknownCode_IsRefused()
		{
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			App appApp = StartApp();
			await CacheOperatorsAsync();
			// Clearing the operator first lets the final Assert.Null show that neither refused
			// attempt logged anyone in.
			AppSettings.Instance.Operator = null;
			LogonPageModel lpmLogon = Logon();

			lpmLogon.OperatorCode = "12";
			// This password differs from the cached pw12 only in letter case, and it must still be
			// refused.
			lpmLogon.OperatorPassword = "PW12";
			AppUser.OnMain(() => lpmLogon.LoginCommand.Execute(null));
			// Waiting for the first alert before changing the fields keeps the two attempts apart;
			// the second wait needs a second alert.
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);
			lpmLogon.OperatorCode = "99";
			lpmLogon.OperatorPassword = "pw12";
			AppUser.OnMain(() => lpmLogon.LoginCommand.Execute(null));
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 1);

			Assert.Equal(new[] { "Alert: Invalid operator code or password!", "Alert: Invalid operator code or password!" }, AndroidDevice.AlertsShown);
			Assert.Same(Container(MyNavigationContainerNames.LoginContainer), appApp.MainPage);
			Assert.Null(AppSettings.Instance.Operator);
		}

		[Fact]
		public async Task MainMenu_IsBuiltFromTheMenuTables_DisabledWithoutLicence_AndEachButtonOpensItsScreen()
		{
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			App appApp = StartApp();
			Guid guiTab = Guid.NewGuid();
			// The local menu is replaced with a 'Stock' tab rather than the server's 'Tools' tab,
			// so the title check shows the menu is built from the local database.
			await App.Database.DeleteAllMobileMenuTabs();
			await App.Database.DeleteAllMobileMenuItems();
			await App.Database.InsertMobileMenuTab(new List<MobileMenuTab> { new MobileMenuTab { MobileMenuTabID = guiTab, MobileMenuTabTitle = "Stock", MobileMenuTabOrder = 1 } });
			await App.Database.InsertMobileMenuItem(new List<MobileMenuItem>
			{
				new MobileMenuItem { MobileMenuItemID = Guid.NewGuid(), MobileMenuItemName = "PingTesting", MobileMenuItemText = "Ping Tester", MobileMenuItemOrder = 1, MobileMenuItemTabID = guiTab },
				new MobileMenuItem { MobileMenuItemID = Guid.NewGuid(), MobileMenuItemName = "NoSuchScreen", MobileMenuItemText = "Old Screen", MobileMenuItemOrder = 2, MobileMenuItemTabID = guiTab }
			});
			FreshNavigationContainer fncMain = Container(MyNavigationContainerNames.MainContainer);

			// Setting MainPage directly reaches the menu without logging in, as the login page is
			// disabled.
			AppUser.OnMain(() => appApp.MainPage = fncMain);
			AppUser.WaitFor(() => ((MainPageModel)fncMain.RootPage.BindingContext).TabView?.Items.Count > 0);

			SfTabView stvTabs = ((MainPageModel)fncMain.RootPage.BindingContext).TabView;
			SfTabItem stiTab = Assert.Single(stvTabs.Items);
			Assert.Equal("Stock", stiTab.Title);
			Assert.Equal(new[] { "Ping Tester", "Old Screen" }, Buttons(stiTab).Select(b => b.Text));
			// Without a licence every menu button is disabled, yet its Command can still be
			// executed, as the next steps do.
			Assert.All(Buttons(stiTab), b => Assert.False(b.IsEnabled));

			AppUser.OnMain(() => Buttons(stiTab).First().Command.Execute(null));
			AppUser.WaitFor(() => fncMain.CurrentPage is Views.System.PingTestingPage);
			Assert.IsType<Views.System.PingTestingPage>(fncMain.CurrentPage);

			// The last button is the 'NoSuchScreen' item, which opens nothing and raises an alert
			// naming its text and item name.
			AppUser.OnMain(() => Buttons(stiTab).Last().Command.Execute(null));
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);
			Assert.Equal("Alert: 'Old Screen' (NoSuchScreen) has no screen in this version!", Assert.Single(AndroidDevice.AlertsShown));
		}

		[Fact]
		public async Task DownloadData_CopiesTheMasterTablesIntoTheCache()
		{
			AppSettings.Instance.SQLConnectionString = m_sfFixture.PcsConnection;
			AppSettings.Instance.SQLSMSConnectionString = m_sfFixture.SmsConnection;
			AppSettings.Instance.DownloadedDate = DateTime.MinValue;
			await App.Database.DeleteAllOperators();
			// Emptying operators and menu tabs first means anything the asserts find was copied by
			// this download.
			await App.Database.DeleteAllMobileMenuTabs();

			DownloadPageModel dpmDownload = null;
			// Resolving the page model builds the page and starts the download with no button
			// pressed. The model is read back from the page's BindingContext.
			AppUser.OnMain(() => dpmDownload = (DownloadPageModel)FreshPageModelResolver.ResolvePageModel<DownloadPageModel>().BindingContext);
			AppUser.WaitFor(() => dpmDownload.SyncFinished, 30);

			Assert.True(dpmDownload.SyncFinished);
			// SyncProcess runs as a fraction and reaches 1.0 when every table has been copied.
			Assert.Equal(1.0, dpmDownload.SyncProcess);
			Assert.Equal("ANNA", App.Database.GetOperator(12).OperatorName);
			// The inactive operator 13 is not copied into the cache.
			Assert.Null(App.Database.GetOperator(13));
			Assert.Equal("Beef rump", App.Database.GetProductByCode("BEEF1").ProductDescription);
			MobileMenuTab mmtTab = Assert.Single(App.Database.GetMobileMenuTabs());
			Assert.Equal(new[] { "PingTesting", "NoSuchScreen" }, mmtTab.Items.OrderBy(i => i.MobileMenuItemOrder).Select(i => i.MobileMenuItemName));
		}

		[Fact]
		public void DatabaseSettings_SaveAndTest_StoresTheConnectionAndReportsTheTest()
		{
			// Splits the fixture's connection string into the separate fields the database
			// settings page edits.
			var sbBuilder = new System.Data.SqlClient.SqlConnectionStringBuilder(m_sfFixture.PcsConnection);
			DatabaseSettingPageModel dspSettings = new DatabaseSettingPageModel();
			dspSettings.DBServerName = sbBuilder.DataSource;
			dspSettings.DBName = sbBuilder.InitialCatalog;
			dspSettings.DBLogin = sbBuilder.UserID;
			dspSettings.DBPassword = sbBuilder.Password;
			dspSettings.DBConnectionTimeout = "5";
			dspSettings.EncryptSQLConnection = false;

			AppUser.OnMain(() => dspSettings.TestSaveCommand.Execute(null));
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 0);
			// The second save points at port 1 on the loopback address. The test expects this
			// connection test to fail, while the new string is still saved.
			dspSettings.DBServerName = "127.0.0.1,1";
			AppUser.OnMain(() => dspSettings.TestSaveCommand.Execute(null));
			AppUser.WaitFor(() => AndroidDevice.AlertsShown.Count > 1);

			Assert.Equal("Information: Tested Successfully!", AndroidDevice.AlertsShown[0]);
			Assert.StartsWith("Error: Test Failed!", AndroidDevice.AlertsShown[1]);
			Assert.Contains("Data Source=127.0.0.1,1", AppSettings.Instance.SQLConnectionString);
			Assert.Equal(AppSettings.Instance.SQLConnectionString, MyDeclaration.SQLConnectionString);
			// Puts back the fixture's connection string in both places so later tests connect to
			// the real database.
			AppSettings.Instance.SQLConnectionString = m_sfFixture.PcsConnection;
			MyDeclaration.SQLConnectionString = m_sfFixture.PcsConnection;
		}

		[Fact]
		public async Task Settings_SavedWebService_IsTheOneTheInvoicePrintCalls()
		{
			// The Settings page is opened from the started app (its save also saves the licence data).
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			StartApp();
			// Binding to port 0 lets the system pick a free port. The listener is stopped at once
			// so the HttpListener below can take that port.
			TcpListener tlFree = new TcpListener(IPAddress.Loopback, 0);
			tlFree.Start();
			int intPort = ((IPEndPoint)tlFree.LocalEndpoint).Port;
			tlFree.Stop();
			string strRequest = null;
			using (HttpListener hlService = new HttpListener())
			{
				hlService.Prefixes.Add("http://127.0.0.1:" + intPort + "/");
				hlService.Start();
				// Answers exactly one request: it records the path and body, then replies with a
				// few bytes as the report.
				Task tService = Task.Run(async () =>
				{
					HttpListenerContext hlcContext = await hlService.GetContextAsync();
					strRequest = hlcContext.Request.Url.AbsolutePath + " " + new System.IO.StreamReader(hlcContext.Request.InputStream).ReadToEnd();
					byte[] abytPdf = System.Text.Encoding.ASCII.GetBytes("%PDF-1.4");
					hlcContext.Response.OutputStream.Write(abytPdf, 0, abytPdf.Length);
					hlcContext.Response.Close();
				});
				SettingPageModel spmSettings = new SettingPageModel();
				spmSettings.WebServiceUrl = "http://127.0.0.1:" + intPort + "/";
				spmSettings.WebServiceApiKey = "KEY-1";

				AppUser.OnMain(() => spmSettings.SaveCommand.Execute(null));
				// The save runs asynchronously on the main thread, so the test waits until the new
				// API key shows up in AppSettings.
				AppUser.WaitFor(() => AppSettings.Instance.PCSWebServiceApiKey == "KEY-1");
				// The invoice print should call the web service URL just saved, sending the saved
				// API key and 41 as the report key.
				await new BasePageModel().PrintInvoice(41);
				// The ten-second delay bounds the wait if no request arrives; strRequest then
				// stays null and the asserts fail.
				await Task.WhenAny(tService, Task.Delay(10000));
			}

			Assert.Equal("KEY-1", AppSettings.Instance.PCSWebServiceApiKey);
			Assert.StartsWith("/api/GetInvoiceReport ", strRequest);
			Assert.Contains("\"ApiKey\":\"KEY-1\"", strRequest);
			// The request body carries the report key as the JSON string "41", not as a number.
			Assert.Contains("\"ReportPrimaryKey\":\"41\"", strRequest);
		}

		[Fact]
		public async Task AutoLogout_AfterTheSessionTime_ReturnsToTheLoginPage()
		{
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			App appApp = StartApp();
			await CacheOperatorsAsync();
			LogonPageModel lpmLogon = Logon();
			lpmLogon.OperatorCode = "12";
			lpmLogon.OperatorPassword = "pw12";
			AppUser.OnMain(() => lpmLogon.LoginCommand.Execute(null));
			AppUser.WaitFor(() => appApp.MainPage == Container(MyNavigationContainerNames.MainContainer));
			Assert.Same(Container(MyNavigationContainerNames.MainContainer), appApp.MainPage);
			try
			{
				// A 300 ms session lets the background timer log the operator out quickly.
				SessionManager.Instance.SessionDuration = TimeSpan.FromMilliseconds(300);
				SessionManager.Instance.StartBackgroundTimer();

				// The wait for the login container is given 5 as its limit.
				AppUser.WaitFor(() => appApp.MainPage == Container(MyNavigationContainerNames.LoginContainer), 5);

				Assert.Same(Container(MyNavigationContainerNames.LoginContainer), appApp.MainPage);
			}
			finally
			{
				// The session duration is reset in the finally block so the timer does not log out
				// later tests in the collection.
				SessionManager.Instance.SessionDuration = TimeSpan.Zero;
			}
		}
	}
}
