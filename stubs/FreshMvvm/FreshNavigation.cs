// Stand-in for FreshMvvm's navigation containers (the FreshMvvm package is not served here), written
// from the app's needs: IFreshNavigationService (push / pop / pop to root on a named container, as
// SubOpPage resolves it from FreshIOC) and FreshNavigationContainer, a Xamarin.Forms NavigationPage
// that registers itself in FreshIOC under its name so CoreMethods.SwitchOutRootNavigation finds it.
using System.Threading.Tasks;
using Xamarin.Forms;

namespace FreshMvvm
{
	public static class Constants
	{
		public const string DefaultNavigationServiceName = "DefaultNavigationServiceName";
	}

	public interface IFreshNavigationService
	{
		string NavigationServiceName { get; }
		Task PushPage(Page page, FreshBasePageModel model, bool modal = false, bool animate = true);
		Task PopPage(bool modal = false, bool animate = true);
		Task PopToRoot(bool animate = true);
		Task PopPageModel(bool modal = false, bool animate = true);
	}

	/// <summary>
	/// A NavigationPage holding one page model's page as its root.
	/// </summary>
	public class FreshNavigationContainer : NavigationPage, IFreshNavigationService
	{
		#region Constructors
		public FreshNavigationContainer(Page page) : this(page, Constants.DefaultNavigationServiceName)
		{
		}

		public FreshNavigationContainer(Page page, string navigationPageName) : base(page)
		{
			NavigationServiceName = navigationPageName;
			FreshBasePageModel fbpModel = page.BindingContext as FreshBasePageModel;
			if (fbpModel != null)
			{
				fbpModel.CurrentNavigationServiceName = navigationPageName;
			}
			RegisterNavigation();
		}
		#endregion

		#region Properties
		public string NavigationServiceName { get; private set; }
		#endregion

		#region Methods
		/// <summary>
		/// Registers this container in FreshIOC under its name (and as the default service while no
		/// other is the default).
		/// </summary>
		protected void RegisterNavigation()
		{
			FreshIOC.Container.Register<IFreshNavigationService>(this, NavigationServiceName);
			IFreshNavigationService fnsDefault;
			if (!FreshIOC.Container.TryResolve(null, out fnsDefault))
			{
				FreshIOC.Container.Register<IFreshNavigationService>(this);
			}
		}

		public virtual Task PushPage(Page page, FreshBasePageModel model, bool modal = false, bool animate = true)
		{
			if (modal)
			{
				return Navigation.PushModalAsync(page, animate);
			}
			return Navigation.PushAsync(page, animate);
		}

		public virtual async Task PopPage(bool modal = false, bool animate = true)
		{
			if (modal && Navigation.ModalStack.Count > 0)
			{
				await Navigation.PopModalAsync(animate);
			}
			else
			{
				await Navigation.PopAsync(animate);
			}
		}

		public virtual Task PopToRoot(bool animate = true)
		{
			return Navigation.PopToRootAsync(animate);
		}

		public Task PopPageModel(bool modal = false, bool animate = true)
		{
			return PopPage(modal, animate);
		}

		#endregion
	}

	/// <summary>
	/// Navigation on a page's own INavigation, for a page model whose page is in no container.
	/// </summary>
	internal class PageNavigationService : IFreshNavigationService
	{
		private readonly Page m_pgPage;

		public PageNavigationService(Page page)
		{
			m_pgPage = page;
		}

		public string NavigationServiceName
		{
			get { return null; }
		}

		public Task PushPage(Page page, FreshBasePageModel model, bool modal = false, bool animate = true)
		{
			return modal ? m_pgPage.Navigation.PushModalAsync(page, animate) : m_pgPage.Navigation.PushAsync(page, animate);
		}

		public async Task PopPage(bool modal = false, bool animate = true)
		{
			if (modal)
			{
				await m_pgPage.Navigation.PopModalAsync(animate);
			}
			else
			{
				await m_pgPage.Navigation.PopAsync(animate);
			}
		}

		public Task PopToRoot(bool animate = true)
		{
			return m_pgPage.Navigation.PopToRootAsync(animate);
		}

		public Task PopPageModel(bool modal = false, bool animate = true)
		{
			return PopPage(modal, animate);
		}
	}
}
