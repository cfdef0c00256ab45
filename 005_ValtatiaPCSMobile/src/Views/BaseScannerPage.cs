/*
 * Builds a scanning page with a secondary toolbar whose items are bound by name to commands on the
 * page's binding context. Each time the page appears, it sets up scanning according to
 * AppSettings.Instance.ShowCameraScanner: it either adds a Scan floating button to the page's Grid
 * or starts HardwareScanner.OpenAsync in the background. OnDisappearing takes out the button that
 * OnAppearing added, so the two calls work as a pair and keep at most one button in the grid.
 */
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public class BaseScannerPage : ContentPage
    {
        /// <summary>
        /// Holds the button made by the latest OnAppearing; it is null while the camera scanner is
        /// off or after the page has left.
        /// </summary>
        private FloatingActionButton m_fabScan;

        public BaseScannerPage()
        {
            //Allow Toolbar to show when navigate to another page
            NavigationPage.SetHasNavigationBar(this, true);
            
            // Each Command is bound by property name, so it resolves against whatever
            // BindingContext the page receives. Secondary items appear in the overflow menu in the
            // order they are added.
            ToolbarItem tbiDownloadData = new ToolbarItem { Text = "Download Data", Order = ToolbarItemOrder.Secondary };
            tbiDownloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");
            ToolbarItems.Add(tbiDownloadData);
            
            ToolbarItem tbiCheckForUpdate = new ToolbarItem { Text = "Check for Updates", Order = ToolbarItemOrder.Secondary };
            tbiCheckForUpdate.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");
            ToolbarItems.Add(tbiCheckForUpdate);

            ToolbarItem tbiSettings = new ToolbarItem { Text = "Settings", Order = ToolbarItemOrder.Secondary };
            tbiSettings.SetBinding(MenuItem.CommandProperty, "SettingCommand");
            ToolbarItems.Add(tbiSettings);

            ToolbarItem tbiLogs = new ToolbarItem { Text = "Logs", Order = ToolbarItemOrder.Secondary };
            tbiLogs.SetBinding(MenuItem.CommandProperty, "LogsCommand");
            ToolbarItems.Add(tbiLogs);

            ToolbarItem tbiLogout = new ToolbarItem { Text = "Log Out", Order = ToolbarItemOrder.Secondary };
            tbiLogout.SetBinding(MenuItem.CommandProperty, "LogOutCommand");
            ToolbarItems.Add(tbiLogout);
            
            ToolbarItem tbiCloseApp = new ToolbarItem { Text = "Exit", Order = ToolbarItemOrder.Secondary };
            tbiCloseApp.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");
            ToolbarItems.Add(tbiCloseApp);


            ToolbarItem tbiTestScanner = new ToolbarItem { Text = "Test Scanner", Order = ToolbarItemOrder.Secondary };
            tbiTestScanner.SetBinding(MenuItem.CommandProperty, "TestScannerCommand");
            ToolbarItems.Add(tbiTestScanner);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // When Content is not a Grid, neither the button nor the hardware scanner is set up.
            if (Content is Grid grid)
            {
                if (AppSettings.Instance.ShowCameraScanner)
                {
                    // A new button is made on every appearance, and only the matching removal in
                    // OnDisappearing stops buttons from piling up in the grid.
                    m_fabScan = new FloatingActionButton {Text = "Scan"};
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    grid.Children.Add(m_fabScan);
                }
                else
                {
                    // The task is not awaited, so the page finishes appearing without waiting for
                    // the scanner to open.
                    Task.Run(HardwareScanner.OpenAsync);
                }
            }

        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // The button is taken out of the grid's children and the field reference dropped.
            if (AppSettings.Instance.ShowCameraScanner)
            {
                // The setting is read again when the page leaves, so removal happens only if the
                // setting is still on at that point.
                if (m_fabScan != null && Content is Grid grid)
                {
                    grid.Children.Remove(m_fabScan);
                }
                m_fabScan = null;
            }
        }
    }
}
