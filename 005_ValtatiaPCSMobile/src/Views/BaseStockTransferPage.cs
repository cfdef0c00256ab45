/*
 * Sets up a stock transfer page with five overflow toolbar items bound by name to commands on its
 * binding context, and it handles the back button itself so the page cannot be left that way. On
 * each appearance it either adds a camera Scan button to a Grid content or starts
 * HardwareScanner.OpenAsync in the background, depending on
 * AppSettings.Instance.ShowCameraScanner. OnDisappearing then takes the button out again.
 */
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public class BaseStockTransferPage : ContentPage
    {
        /// <summary>
        /// Holds the button from the latest OnAppearing so that OnDisappearing can remove that same
        /// instance.
        /// </summary>
        private FloatingActionButton m_fabScan;

        public BaseStockTransferPage()
        {
            //Allow Toolbar to show when navigate to another page
            NavigationPage.SetHasNavigationBar(this, true);

            // The binding paths are command property names on the page's BindingContext. The items
            // appear in the overflow menu in the order they are added.
            ToolbarItem tbiDownloadData = new ToolbarItem { Text = "Download Data", Order = ToolbarItemOrder.Secondary };
            tbiDownloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");
            ToolbarItems.Add(tbiDownloadData);

            ToolbarItem tbiCheckForUpdate = new ToolbarItem { Text = "Check for Updates", Order = ToolbarItemOrder.Secondary };
            tbiCheckForUpdate.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");
            ToolbarItems.Add(tbiCheckForUpdate);

            ToolbarItem tbiSettings = new ToolbarItem { Text = "Settings", Order = ToolbarItemOrder.Secondary };
            tbiSettings.SetBinding(MenuItem.CommandProperty, "SettingCommand");
            ToolbarItems.Add(tbiSettings);

            ToolbarItem tbiLogout = new ToolbarItem { Text = "Log Out", Order = ToolbarItemOrder.Secondary };
            tbiLogout.SetBinding(MenuItem.CommandProperty, "LogOutCommand");
            ToolbarItems.Add(tbiLogout);

            ToolbarItem tbiCloseApp = new ToolbarItem { Text = "Exit", Order = ToolbarItemOrder.Secondary };
            tbiCloseApp.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");
            ToolbarItems.Add(tbiCloseApp);
        }

        /// <summary>
        /// Returning true marks the back press as handled, so the device back button does not pop
        /// this page.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            return true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // When Content is not a Grid, no scanner of either kind is set up.
            if (Content is Grid grid)
            {
                if (AppSettings.Instance.ShowCameraScanner)
                {
                    // This runs on every appearance, so the removal in OnDisappearing is what
                    // stops extra buttons from building up.
                    m_fabScan = new FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    grid.Children.Add(m_fabScan);
                }
                else
                {
                    // This is not awaited, so opening the scanner does not hold up the page
                    // appearing.
                    Task.Run(HardwareScanner.OpenAsync);
                }
            }

            
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // The button is taken out of the grid and the field is cleared.
            if (AppSettings.Instance.ShowCameraScanner)
            {
                // Removal depends on the setting as it is now, not on the value it had when the
                // button was added.
                if (m_fabScan != null && Content is Grid grid)
                {
                    grid.Children.Remove(m_fabScan);
                }
                m_fabScan = null;
            }
        }
    }
}
