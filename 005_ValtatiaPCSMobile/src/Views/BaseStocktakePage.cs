/*
 * Sets up a stocktake page with five overflow toolbar items bound by name to commands on its
 * binding context, including one for deleting old internal stocktakes, and it handles the back
 * button itself so the page cannot be left that way. On each appearance it adds a camera Scan
 * button to a Grid content or starts HardwareScanner.OpenAsync in the background, according to
 * AppSettings.Instance.ShowCameraScanner. On disappearing it removes the button.
 */
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public class BaseStocktakePage : ContentPage
    {
        /// <summary>
        /// Holds the button from the latest OnAppearing; OnDisappearing uses it to find the child
        /// to remove.
        /// </summary>
        private FloatingActionButton m_fabScan;

        public BaseStocktakePage()
        {
            //Allow Toolbar to show when navigate to another page
            NavigationPage.SetHasNavigationBar(this, true);

            // Each Command is bound by property name against the page's BindingContext, and the
            // items appear in the overflow menu in the order they are added.
            ToolbarItem tbiDownloadData = new ToolbarItem { Text = "Download Data", Order = ToolbarItemOrder.Secondary };
            tbiDownloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");
            ToolbarItems.Add(tbiDownloadData);

            ToolbarItem tbiCheckForUpdate = new ToolbarItem { Text = "Check for Updates", Order = ToolbarItemOrder.Secondary };
            tbiCheckForUpdate.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");
            ToolbarItems.Add(tbiCheckForUpdate);

            ToolbarItem tbiSettings = new ToolbarItem { Text = "Settings", Order = ToolbarItemOrder.Secondary };
            tbiSettings.SetBinding(MenuItem.CommandProperty, "SettingCommand");
            ToolbarItems.Add(tbiSettings);

            ToolbarItem tbiDeleteOldStocktake = new ToolbarItem { Text = "Delete Old Internal Stocktake", Order = ToolbarItemOrder.Secondary };
            tbiDeleteOldStocktake.SetBinding(MenuItem.CommandProperty, "DeleteOldStocktakeCommand");
            ToolbarItems.Add(tbiDeleteOldStocktake);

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

            // When Content is not a Grid, neither the button nor the hardware scanner is set up.
            if (Content is Grid grid)
            {
                if (AppSettings.Instance.ShowCameraScanner)
                {
                    // Each appearance adds a fresh button, which OnDisappearing removes again.
                    m_fabScan = new FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    grid.Children.Add(m_fabScan);
                }
                else
                {
                    // This is fire-and-forget: OnAppearing returns before the scanner has finished
                    // opening.
                    Task.Run(HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // Unlike in the related pages, removal here does not check the setting, so a button
            // that was added is taken out even if the setting has changed since.
            if (m_fabScan != null && Content is Grid grid)
            {
                grid.Children.Remove(m_fabScan);
            }

            // This clears the reference. The button has already been removed from the grid above.
            if (AppSettings.Instance.ShowCameraScanner)
            {
                m_fabScan = null;
            }
        }
    }
}
