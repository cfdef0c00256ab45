/*
 * Builds a content page whose secondary menu offers download, update check, settings, cache
 * clearing, logs, log out and exit, each bound by name to a command of the binding context. On
 * appearing with a Grid as its content, it adds a Scan floating button when the camera scanner
 * setting is on and otherwise opens the hardware scanner in the background. OnDisappearing removes
 * the button recorded in m_fabScan.
 */
namespace Valtatia.PCS.Mobile.Views
{
    using global::Xamarin.Forms;

    public class BasePalletBuildPage : ContentPage
    {
        public BasePalletBuildPage()
        {
            NavigationPage.SetHasNavigationBar(this, true);

            var downloadData = new ToolbarItem
            {
                Text = "Download Data",
                Order = ToolbarItemOrder.Secondary
            };

            downloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");

            ToolbarItems.Add(downloadData);


            var CheckForUpdate = new ToolbarItem
            {
                Text = "Check for Updates",
                Order = ToolbarItemOrder.Secondary
            };

            CheckForUpdate.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");

            ToolbarItems.Add(CheckForUpdate);

            var ButtonSettings = new ToolbarItem
            {
                Text = "Settings",
                Order = ToolbarItemOrder.Secondary
            };

            ButtonSettings.SetBinding(MenuItem.CommandProperty, "SettingCommand");

            ToolbarItems.Add(ButtonSettings);

            var ClearCache = new ToolbarItem
            {
                Text = "Clear Cache",
                Order = ToolbarItemOrder.Secondary
            };

            // The path is ClearPalletCacheCommand, so a model bound to this page must expose a
            // command under exactly that name for Clear Cache to act.
            ClearCache.SetBinding(MenuItem.CommandProperty, "ClearPalletCacheCommand");

            ToolbarItems.Add(ClearCache);

            var Logs = new ToolbarItem
            {
                Text = "Logs",
                Order = ToolbarItemOrder.Secondary
            };

            Logs.SetBinding(MenuItem.CommandProperty, "LogsCommand");

            ToolbarItems.Add(Logs);

            var LogOut = new ToolbarItem
            {
                Text = "Log Out",
                Order = ToolbarItemOrder.Secondary
            };

            LogOut.SetBinding(MenuItem.CommandProperty, "LogOutCommand");
            ToolbarItems.Add(LogOut);

            var CloseApplication = new ToolbarItem
            {
                Text = "Exit",
                Order = ToolbarItemOrder.Secondary
            };
            CloseApplication.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");

            ToolbarItems.Add(CloseApplication);

        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // With content that is not a Grid, the method does nothing beyond the base call.
            if (Content is Grid content)
            {
                if (Helpers.AppSettings.Instance.ShowCameraScanner)
                {
                    // A new button is added each time the page appears; OnDisappearing removes it.
                    m_fabScan = new Controls.FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    content.Children.Add(m_fabScan);
                }
                else
                {
                    // The task is not awaited: the scanner opens on a thread-pool thread while the
                    // page carries on appearing.
                    _ = global::System.Threading.Tasks.Task.Run(Helpers.HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // The button is detached from the grid and the field cleared.
            if (Helpers.AppSettings.Instance.ShowCameraScanner)
            {
                if (m_fabScan != null && Content is Grid content)
                {
                    content.Children.Remove(m_fabScan);
                }
                m_fabScan = default;
            }
        }
        /// <summary>
        /// Set when the Scan button is added and reset in OnDisappearing while the camera scanner
        /// setting is on. This keeps a reference to the button that is in the grid.
        /// </summary>
        private Controls.FloatingActionButton m_fabScan;


    }
}
