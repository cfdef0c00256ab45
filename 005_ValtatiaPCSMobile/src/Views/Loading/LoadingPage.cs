using System;
using FreshMvvm;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Loading
{
	/// <summary>
	/// The first page App.OnStart shows, once configuration, settings and licence data are loaded.
	/// When it appears it opens the local SQLite cache, builds the navigation containers (login:
	/// LogonPage, main: MainPage), checks the licence, shows the login container and then checks
	/// the downloaded data: never downloaded, or a download required (after an update), pushes
	/// Download Data; otherwise stale data is offered for download.
	/// </summary>
	public partial class LoadingPage : ContentPage
	{
		#region Fields
		private readonly Label m_lblStatus;
		private bool m_blnStarted;
		#endregion Fields

		#region Constructor
		public LoadingPage()
		{
			m_lblStatus = new Label { Text = "Loading ...", HorizontalTextAlignment = TextAlignment.Center };
			Content = new StackLayout
			{
				VerticalOptions = LayoutOptions.Center,
				Padding = new Thickness(10),
				Children =
				{
					new Label { Text = "PCS Mobile", HorizontalTextAlignment = TextAlignment.Center, FontAttributes = FontAttributes.Bold },
					new ActivityIndicator { IsRunning = true },
					m_lblStatus
				}
			};
		}
		#endregion Constructor

		#region Methods
		protected override async void OnAppearing()
		{
			base.OnAppearing();
			if (m_blnStarted)
				return;
			m_blnStarted = true;

			try
			{
				m_lblStatus.Text = "Opening the local database ...";
				await App.Database.InitAsync();
				await App.Database.RefreshLookups();

				FreshPageModelResolver.PageModelMapper = new MyFreshPageModelMapper();
				Page pgLogon = FreshPageModelResolver.ResolvePageModel<LogonPageModel>();
				FreshNavigationContainer fncLogin = new FreshNavigationContainer(pgLogon, MyNavigationContainerNames.LoginContainer);
				FreshNavigationContainer fncMain = new FreshNavigationContainer(FreshPageModelResolver.ResolvePageModel<MainPageModel>(), MyNavigationContainerNames.MainContainer);

				m_lblStatus.Text = "Checking the licence ...";
				LogonPageModel lpmLogon = (LogonPageModel)pgLogon.BindingContext;
				await lpmLogon.ConfigureCustomerLicense();
				lpmLogon.UpdateLicenseState();

				lpmLogon.CoreMethods.SwitchOutRootNavigation(MyNavigationContainerNames.LoginContainer);

				if (AppSettings.Instance.RequiredDownloadData || AppSettings.Instance.DownloadedDate == DateTime.MinValue)
				{
					await lpmLogon.CoreMethods.PushPageModel<DownloadPageModel>(true);
				}
				else
				{
					await lpmLogon.CheckDownloadedData();
				}
			}
			catch (Exception ex)
			{
				m_lblStatus.Text = "Start failed: " + ex.Message;
				try
				{
					await App.Database.AddLog(ex);
				}
				catch (Exception)
				{
					AppSettings.Instance.LogSqliteError(ex, "LoadingPage");
				}
			}
		}
		#endregion Methods
	}
}
