// Stand-in for FreshMvvm's IPageModelCoreMethods / PageModelCoreMethods (the FreshMvvm package is not
// served here), written from the app's calls: push a page model (its page found by the mapper), pop
// with or without returned data, pop to root, alerts and action sheets on the current page, and
// switching the application's root to another named navigation container.
using System.Threading.Tasks;
using Xamarin.Forms;

namespace FreshMvvm
{
	public interface IPageModelCoreMethods
	{
		Task DisplayAlert(string title, string message, string cancel = "OK");
		Task<bool> DisplayAlert(string title, string message, string accept, string cancel);
		Task<string> DisplayActionSheet(string title, string cancel, string destruction, params string[] buttons);
		Task PushPageModel<T>(object data, bool modal = false, bool animate = true) where T : FreshBasePageModel;
		Task PushPageModel<T>(bool sendingBackModel, bool modal = false, bool animate = true) where T : FreshBasePageModel;
		Task PushPageModel<T>() where T : FreshBasePageModel;
		Task PopPageModel(bool modal = false, bool animate = true);
		Task PopPageModel(object data, bool modal = false, bool animate = true);
		Task PopToRoot(bool animate = true);
		void SwitchOutRootNavigation(string navigationServiceName);
	}

	public class PageModelCoreMethods : IPageModelCoreMethods
	{
		#region Fields
		private readonly Page m_pgCurrentPage;
		private readonly FreshBasePageModel m_fbpCurrentPageModel;
		#endregion

		#region Constructor
		public PageModelCoreMethods(Page currentPage, FreshBasePageModel pageModel)
		{
			m_pgCurrentPage = currentPage;
			m_fbpCurrentPageModel = pageModel;
		}
		#endregion

		#region Alerts
		/// <summary>
		/// Alerts go to the page model's page, or to the application's main page when it has none.
		/// </summary>
		private Page AlertPage
		{
			get { return m_pgCurrentPage ?? Application.Current?.MainPage; }
		}

		public Task DisplayAlert(string title, string message, string cancel = "OK")
		{
			return AlertPage.DisplayAlert(title, message, cancel);
		}

		public Task<bool> DisplayAlert(string title, string message, string accept, string cancel)
		{
			return AlertPage.DisplayAlert(title, message, accept, cancel);
		}

		public Task<string> DisplayActionSheet(string title, string cancel, string destruction, params string[] buttons)
		{
			return AlertPage.DisplayActionSheet(title, cancel, destruction, buttons);
		}
		#endregion

		#region Navigation
		/// <summary>
		/// The container this page model lives in, found in FreshIOC by its name; the current root
		/// container when that name is not registered.
		/// </summary>
		private IFreshNavigationService NavigationService
		{
			get
			{
				IFreshNavigationService fnsService = null;
				if (m_fbpCurrentPageModel != null)
				{
					FreshIOC.Container.TryResolve(m_fbpCurrentPageModel.CurrentNavigationServiceName, out fnsService);
				}
				if (fnsService == null)
				{
					FreshIOC.Container.TryResolve(null, out fnsService);
				}
				if (fnsService == null && AlertPage != null)
				{
					// No container: navigate on the page's (or the main page's) own Navigation.
					fnsService = new PageNavigationService(AlertPage);
				}
				return fnsService;
			}
		}

		public Task PushPageModel<T>() where T : FreshBasePageModel
		{
			return PushPageModel<T>(null);
		}

		/// <summary>
		/// A Boolean given to PushPageModel reaches the pushed page model's Init as its data, as for
		/// any other value.
		/// </summary>
		public Task PushPageModel<T>(bool sendingBackModel, bool modal = false, bool animate = true) where T : FreshBasePageModel
		{
			return PushPageModel<T>((object)sendingBackModel, modal, animate);
		}

		public async Task PushPageModel<T>(object data, bool modal = false, bool animate = true) where T : FreshBasePageModel
		{
			IFreshNavigationService fnsService = NavigationService;
			Page pgPage = FreshPageModelResolver.ResolvePageModel<T>(data, m_fbpCurrentPageModel, fnsService?.NavigationServiceName, modal);
			await fnsService.PushPage(pgPage, (FreshBasePageModel)pgPage.BindingContext, modal, animate);
		}

		public Task PopPageModel(bool modal = false, bool animate = true)
		{
			return PopPageModel(null, modal, animate);
		}

		/// <summary>
		/// Pops this page model's page; data other than null goes to the previous page model's
		/// ReverseInit.
		/// </summary>
		public async Task PopPageModel(object data, bool modal = false, bool animate = true)
		{
			await NavigationService.PopPage(modal || (m_fbpCurrentPageModel != null && m_fbpCurrentPageModel.IsModal), animate);
			if (data != null && m_fbpCurrentPageModel?.PreviousPageModel != null)
			{
				m_fbpCurrentPageModel.PreviousPageModel.ReverseInit(data);
			}
		}

		public Task PopToRoot(bool animate = true)
		{
			return NavigationService.PopToRoot(animate);
		}

		/// <summary>
		/// Makes the container registered under the name the application's main page.
		/// </summary>
		public void SwitchOutRootNavigation(string navigationServiceName)
		{
			IFreshNavigationService fnsService = FreshIOC.Container.Resolve<IFreshNavigationService>(navigationServiceName);
			Page pgRoot = fnsService as Page;
			if (pgRoot == null)
			{
				throw new System.InvalidOperationException("The navigation service '" + navigationServiceName + "' is not a page.");
			}
			FreshIOC.Container.Register<IFreshNavigationService>(fnsService);
			Application.Current.MainPage = pgRoot;
		}
		#endregion
	}
}
