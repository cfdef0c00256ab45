using System;
using System.Linq;
using System.Reflection;
using FreshMvvm;
using Syncfusion.XForms.TabView;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using static Valtatia.PCS.Mobile.Helpers.TabViewDefiner;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
	/// <summary>
	/// The main menu (root of the main container): one tab per MobileMenuTab row of the local cache,
	/// one button per MobileMenuItem. An item's MobileMenuItemName names the page model its button
	/// opens (with or without the "PageModel" ending). The buttons are enabled only while the
	/// licence is active; the menu is rebuilt when MyDeclaration.RefreshMenu is set.
	/// </summary>
	public class MainPageModel : BasePageModel
	{
		#region Fields
		private SfTabView m_stvTabView;
		#endregion Fields

		#region Properties
		/// <summary>
		/// Set by MainPage on each appearance.
		/// </summary>
		public SfTabView TabView
		{
			get { return m_stvTabView; }
			set { m_stvTabView = value; RaisePropertyChanged(nameof(TabView)); }
		}
		#endregion Properties

		#region Life cycle
		public override void Init(object initData)
		{
			base.Init(initData);

			// The session timer ends the session on this container.
			SessionManager.Instance.SessionExpired += AutoLogout;

			// The screens open the hardware scanner that is set up here, once the app reaches its menu.
			_ = InitialiseScannerAsync();
		}

		protected override void ViewIsAppearing(object sender, EventArgs e)
		{
			base.ViewIsAppearing(sender, e);

			if (LicensingData.Licensing != null)
			{
				UpdateLicenseState();
			}
			if (TabView != null && (MyDeclaration.RefreshMenu || TabView.Items.Count == 0))
			{
				LoadMenu();
			}
		}
		#endregion Life cycle

		#region Methods
		/// <summary>
		/// Builds the tabs from the cached menu rows, each button pushing its page model.
		/// </summary>
		public void LoadMenu()
		{
			var lstTabs = App.Database.GetMobileMenuTabs();
			foreach (MobileMenuTab mmtTab in lstTabs)
			{
				foreach (MobileMenuItem mmiItem in mmtTab.Items)
				{
					MobileMenuItem mmiThis = mmiItem;
					mmiThis.ButtonCommand = new Command(async () => await OpenMenuItem(mmiThis));
				}
			}

			TabView.Items.Clear();
			TabViewDefiner.GenerateTabs(TabView, lstTabs, AppSettings.Instance.LicenseActive);
			MyDeclaration.RefreshMenu = false;
		}

		/// <summary>
		/// The page model type a menu item names, or null.
		/// </summary>
		public static Type GetMenuPageModel(MobileMenuItem mmiItem)
		{
			string strName = (mmiItem.MobileMenuItemName ?? string.Empty).Trim();
			if (strName.Length == 0)
				return null;

			return typeof(MainPageModel).Assembly.GetTypes().FirstOrDefault(t => typeof(FreshBasePageModel).IsAssignableFrom(t) && !t.IsAbstract
				&& (string.Equals(t.Name, strName, StringComparison.OrdinalIgnoreCase) || string.Equals(t.Name, strName + "PageModel", StringComparison.OrdinalIgnoreCase)));
		}

		private async System.Threading.Tasks.Task OpenMenuItem(MobileMenuItem mmiItem)
		{
			try
			{
				Type typPageModel = GetMenuPageModel(mmiItem);
				if (typPageModel == null)
				{
					throw new AlertException("'" + mmiItem.MobileMenuItemText + "' (" + mmiItem.MobileMenuItemName + ") has no screen in this version!");
				}

				await ScreenLoading("Please Wait ...");
				MethodInfo miPush = typeof(IPageModelCoreMethods).GetMethod(nameof(IPageModelCoreMethods.PushPageModel), new[] { typeof(object), typeof(bool), typeof(bool) }).MakeGenericMethod(typPageModel);
				await (System.Threading.Tasks.Task)miPush.Invoke(CoreMethods, new object[] { null, false, true });
			}
			catch (Exception ex)
			{
				await ManageExceptions(ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex);
			}
			finally
			{
				ScreenFinished();
			}
		}
		#endregion Methods
	}
}
