using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Android.StandIn;
using FreshMvvm;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Views;
using Valtatia.PCS.Mobile.Views.Orders;
using Xamarin.Forms;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The device identity the Android head's IDeviceInfo gives (008); App.OnStart reads it first.
	/// </summary>
	public class TestDeviceInfo : IDeviceInfo
	{
		public string GetDeviceID() { return "test-device"; }
		public string GetDeviceModel() { return "test-model"; }
		public string GetDeviceSerialNumber() { return "SN1"; }
	}

	/// <summary>
	/// The app started as the Android head does, without an activity: Forms on the platform
	/// stand-in, App.OnStart (App.xaml's resources, licence data), the page-model mapper, and the
	/// local SQLite cache.
	/// </summary>
	public class PagesFixture : IAsyncLifetime
	{
		public App App { get; private set; }

		public async Task InitializeAsync()
		{
			if (!Forms.IsInitialized)
				Forms.Init(new Android.App.Activity(), null);
			DependencyService.Register<IDeviceInfo, TestDeviceInfo>();
			AppSettings.Instance.Operator = new Operator { OperatorCode = 7, OperatorName = "TESTER" };
			await Valtatia.PCS.Mobile.App.Database.InitAsync();
			await Valtatia.PCS.Mobile.App.Database.RefreshLookups();

			// Data counts as downloaded, so the start shows the login page without Download Data.
			AppSettings.Instance.DownloadedDate = DateTime.Now;
			// Started on the main thread, as on a device, so the start's awaits come back to it.
			AndroidDevice.InvokeOnMainThread(() =>
			{
				App = new App();
				global::Xamarin.Forms.Platform.Android.Platform.Attach(App);
				App.SendStart();
			});
			// The loading page builds the containers and shows the login container.
			DateTime dtEnd = DateTime.UtcNow.AddSeconds(10);
			do
			{
				AndroidDevice.DrainMainThread();
				System.Threading.Thread.Sleep(20);
			}
			while (!(App.MainPage is FreshNavigationContainer) && DateTime.UtcNow < dtEnd);
			AndroidDevice.DrainMainThread();
			FreshPageModelResolver.PageModelMapper = new MyFreshPageModelMapper();
		}

		public Task DisposeAsync()
		{
			return Task.CompletedTask;
		}
	}

	[CollectionDefinition("Pages")]
	public class PagesCollection : ICollectionFixture<PagesFixture>
	{
	}

	[Collection("Pages")]
	public class PageTests
	{
		/// <summary>
		/// Page models with no page of their own in the source (nothing pushes them as a screen).
		/// </summary>
		static readonly string[] ms_astrPageless = { };

		readonly PagesFixture m_pfFixture;

		public PageTests(PagesFixture pfFixture)
		{
			m_pfFixture = pfFixture;
		}

		public static IEnumerable<object[]> PageModels()
		{
			return typeof(App).Assembly.GetTypes()
				.Where(t => typeof(FreshBasePageModel).IsAssignableFrom(t) && !t.IsAbstract && t != typeof(BasePageModel) && !ms_astrPageless.Contains(t.Name))
				.OrderBy(t => t.FullName)
				.Select(t => new object[] { t.FullName });
		}

		[Theory]
		[MemberData(nameof(PageModels))]
		public void EachPageModel_HasItsPage_BuiltFromItsXaml(string strPageModel)
		{
			Type typPageModel = typeof(App).Assembly.GetType(strPageModel);

			Type typPage = Type.GetType(new MyFreshPageModelMapper().GetPageTypeName(typPageModel));

			Assert.NotNull(typPage);
			ContentPage cpPage = Assert.IsAssignableFrom<ContentPage>(Activator.CreateInstance(typPage));
			Assert.NotNull(cpPage.Content);
		}
		/// <summary>
		/// A new purchase order (the page model the order screen opens with) and its navigation
		/// container as the main root, with two products in the local cache.
		/// </summary>
		async Task<(FreshNavigationContainer, NewPurchaseOrderPageModel)> OpenNewPurchaseOrderAsync()
		{
			await Valtatia.PCS.Mobile.App.Database.DeleteAllProducts();
			await Valtatia.PCS.Mobile.App.Database.InsertProducts(new List<Product>
			{
				new Product { ProductCode = "LAMBLEG", ProductEANBarcode = "950600013435", ProductDescription = "Lamb leg", ProductCustCode = "L1", ProductTraceble = true, ProductPieces = 1 },
				new Product { ProductCode = "MINCE", ProductEANBarcode = "9300000000012", ProductDescription = "Mince 1kg", ProductCustCode = "M1", ProductFixWeight = 1m }
			});
			// on the main thread, as on a device: Init's awaits come back to it
			Page pgOrder = null;
			FreshNavigationContainer fncMain = null;
			AndroidDevice.InvokeOnMainThread(() =>
			{
				pgOrder = FreshPageModelResolver.ResolvePageModel<NewPurchaseOrderPageModel>();
				fncMain = new FreshNavigationContainer(pgOrder, MyNavigationContainerNames.MainContainer);
				m_pfFixture.App.MainPage = fncMain;
			});
			AndroidDevice.DrainMainThread();
			return (fncMain, (NewPurchaseOrderPageModel)pgOrder.BindingContext);
		}

		/// <summary>
		/// Runs the main thread until the condition holds (commands are async void and wait for
		/// the busy overlay's short delay), at most 5 s.
		/// </summary>
		static void WaitFor(Func<bool> fnCondition)
		{
			DateTime dtEnd = DateTime.UtcNow.AddSeconds(5);
			do
			{
				AndroidDevice.DrainMainThread();
				if (fnCondition())
					return;
				System.Threading.Thread.Sleep(20);
			}
			while (DateTime.UtcNow < dtEnd);
		}

		static Page TopPage(FreshNavigationContainer fncContainer)
		{
			return fncContainer.Navigation.NavigationStack.Last();
		}

		[Fact]
		public async Task AddProduct_PushesTheProductList_AndBackPopsToTheOrder()
		{
			var (fncMain, npoOrder) = await OpenNewPurchaseOrderAsync();

			npoOrder.AddProductCommand.Execute(null);
			AndroidDevice.DrainMainThread();

			ProductPageModel ppmProducts = Assert.IsType<ProductPageModel>(TopPage(fncMain).BindingContext);
			Assert.IsType<ProductPage>(TopPage(fncMain));
			Assert.Same(npoOrder, ppmProducts.PreviousPageModel);

			await ppmProducts.CoreMethods.PopPageModel();
			AndroidDevice.DrainMainThread();

			Assert.Same(npoOrder, TopPage(fncMain).BindingContext);
			Assert.Empty(npoOrder.OrderDetails);
		}

		[Fact]
		public async Task TappingAProductInTheList_ReturnsItToTheOrderAsANewLine()
		{
			var (fncMain, npoOrder) = await OpenNewPurchaseOrderAsync();
			npoOrder.AddProductCommand.Execute(null);
			AndroidDevice.DrainMainThread();
			ProductPage ppPage = Assert.IsType<ProductPage>(TopPage(fncMain));
			ProductPageModel ppmProducts = (ProductPageModel)ppPage.BindingContext;
			ppmProducts.SearchCommand.Execute("MINCE");
			WaitFor(() => ppmProducts.ProductList?.Count == 1 && !ppmProducts.IsBusy);

			// The list's row for the product, as the operator taps it.
			Syncfusion.ListView.XForms.SfListView lvItems = ppPage.FindByName<Syncfusion.ListView.XForms.SfListView>("lvItems");
			View vwRow = Descendants(lvItems).OfType<View>().First(v => v.GestureRecognizers.OfType<TapGestureRecognizer>().Any() && v.BindingContext is Product p && p.ProductCode == "MINCE");
			vwRow.GestureRecognizers.OfType<TapGestureRecognizer>().First().SendTapped(vwRow);
			WaitFor(() => npoOrder.OrderDetails.Count > 0);

			Assert.Same(npoOrder, TopPage(fncMain).BindingContext);
			SavedOrderDetail sodLine = Assert.Single(npoOrder.OrderDetails);
			Assert.Equal("MINCE", sodLine.ProductCode);
			Assert.Equal("Carton", sodLine.OrderDetailItemType);
		}

		[Fact]
		public async Task LogOut_AfterYes_SwitchesToTheLoginContainer()
		{
			FreshNavigationContainer fncLogin = null;
			AndroidDevice.InvokeOnMainThread(() => fncLogin = new FreshNavigationContainer(new LogonPage(), MyNavigationContainerNames.LoginContainer));
			var (fncMain, npoOrder) = await OpenNewPurchaseOrderAsync();
			AndroidDevice.AlertAnswers.Enqueue(true);

			npoOrder.LogOutCommand.Execute(null);
			WaitFor(() => m_pfFixture.App.MainPage == fncLogin);

			Assert.Same(fncLogin, m_pfFixture.App.MainPage);
		}

		internal static IEnumerable<Element> Descendants(Element elParent)
		{
			foreach (Element elChild in ((IElementController)elParent).LogicalChildren.Concat(elParent is Layout<View> lyt ? lyt.Children : Enumerable.Empty<View>()).Distinct())
			{
				yield return elChild;
				foreach (Element elGrandChild in Descendants(elChild))
					yield return elGrandChild;
			}
			if (elParent is ContentView cv && cv.Content != null)
			{
				yield return cv.Content;
				foreach (Element e in Descendants(cv.Content)) yield return e;
			}
			if (elParent is ScrollView sv && sv.Content != null)
			{
				yield return sv.Content;
				foreach (Element e in Descendants(sv.Content)) yield return e;
			}
		}
	}
}
