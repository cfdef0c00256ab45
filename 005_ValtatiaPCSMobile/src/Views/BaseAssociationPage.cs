/*
 * Base page for association screens that puts five overflow menu items on the toolbar, each bound
 * by property name to a command on the page's binding context. When the page appears, it either
 * adds a camera scan button to Grid content or starts the hardware scanner, depending on
 * AppSettings. When it disappears, the button is removed again. Unlike the database and download
 * base pages, it leaves the back button with its default handling.
 */
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public class BaseAssociationPage : ContentPage
    {
        private FloatingActionButton m_fabScan;

        public BaseAssociationPage()
        {
            NavigationPage.SetHasNavigationBar(this, true);

            //Download Data
            ToolbarItem tbDownloadData = new ToolbarItem { Text = "Download Data", Order = ToolbarItemOrder.Secondary };
            // The command is resolved by name on whatever BindingContext the page gets. If that
            // object has no DownloadDataCommand, the item still shows but does nothing.
            tbDownloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");
            ToolbarItems.Add(tbDownloadData);

            //Update Check
            ToolbarItem tbUpdateCheck = new ToolbarItem { Text = "Check for Updates", Order = ToolbarItemOrder.Secondary };
            tbUpdateCheck.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");
            ToolbarItems.Add(tbUpdateCheck);

            //Settings
            ToolbarItem tbSettings = new ToolbarItem { Text = "Settings", Order = ToolbarItemOrder.Secondary };
            tbSettings.SetBinding(MenuItem.CommandProperty, "SettingCommand");
            ToolbarItems.Add(tbSettings);

            //Log Out
            ToolbarItem tbLogOut = new ToolbarItem { Text = "Log Out", Order = ToolbarItemOrder.Secondary };
            tbLogOut.SetBinding(MenuItem.CommandProperty, "LogOutCommand");
            ToolbarItems.Add(tbLogOut);

            //Exit
            ToolbarItem tbExit = new ToolbarItem { Text = "Exit", Order = ToolbarItemOrder.Secondary };
            tbExit.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");
            ToolbarItems.Add(tbExit);
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // Only Grid content gets scanner handling; any other layout gets neither the button
            // nor the hardware scanner.
            if (Content is Grid g)
            {
                if (AppSettings.Instance.ShowCameraScanner)
                {
                    m_fabScan = new FloatingActionButton { Text = "Scan" };
                    // The button binds to CameraScannerCommand on the same binding context as the
                    // toolbar items.
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    // A new button is added on every appearance. Disappearing takes it out of
                    // the grid again.
                    g.Children.Add(m_fabScan);
                }
                else
                {
                    // Runs on a pool thread and is not awaited, so the page appears without
                    // waiting for the scanner to open.
                    Task.Run(HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            // The button is taken out of the grid and the reference dropped.
            if (m_fabScan != null && Content is Grid g)
                g.Children.Remove(m_fabScan);
            // The field is cleared only while the setting is on. If the setting was switched off
            // while the page was shown, the button is still removed above, but the field keeps it
            // until a later camera-mode appearance overwrites it.
            if (AppSettings.Instance.ShowCameraScanner)
                m_fabScan = null;
        }
    }
}
