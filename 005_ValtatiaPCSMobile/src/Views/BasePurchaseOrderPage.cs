/*
 * Builds a content page whose secondary menu has download, update check, settings, cache clearing,
 * an optional blank receival item, log out and exit, each bound by name to a command on the
 * binding context. When the page is shown with a Grid as its content, it adds a Scan floating
 * button if the camera scanner setting is on. Otherwise it opens the hardware scanner in the
 * background. OnDisappearing takes the button out again.
 */
namespace Valtatia.PCS.Mobile.Views
{
    using global::Xamarin.Forms;

    public class BasePurchaseOrderPage : ContentPage
    {
        public BasePurchaseOrderPage()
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

            ClearCache.SetBinding(MenuItem.CommandProperty, "ClearCacheCommand");
            ToolbarItems.Add(ClearCache);

            // The setting is checked once, here, so toggling it later changes the menu only for
            // pages built afterwards. When it is on, the item sits between Clear Cache and Log
            // Out.
            if (Helpers.AppSettings.Instance.GoodsRecievedBlankRecieval)
            {
                var BlankRecieval = new ToolbarItem
                {
                    Text = "Blank Receival",
                    IconImageSource = "",
                    Order = ToolbarItemOrder.Secondary
                };

                // The model's property name must match this binding path exactly, spelling
                // included.
                BlankRecieval.SetBinding(MenuItem.CommandProperty, "BlankRecievalCommand");
                ToolbarItems.Add(BlankRecieval);
            }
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
            // Neither the button nor the hardware scanner is touched when the content is not a
            // Grid.
            if (Content is Grid content)
            {
                if (Helpers.AppSettings.Instance.ShowCameraScanner)
                {
                    // Created and added on every appearance; OnDisappearing takes it out again.
                    m_fabScan = new Controls.FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    content.Children.Add(m_fabScan);
                }
                else
                {
                    // The task is discarded, so OnAppearing returns without waiting for the
                    // scanner to open.
                    _ = global::System.Threading.Tasks.Task.Run(Helpers.HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // The button is taken out of the grid and the reference cleared.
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
        /// Refers to the Scan button added in the latest appearance, so removal targets that
        /// instance. It is null before the first appearance and after OnDisappearing clears it.
        /// </summary>
        private Controls.FloatingActionButton m_fabScan;

    }
}
