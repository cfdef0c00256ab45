/*
 * Base page for database screens. It uses the same scanner handling as the association base page
 * and a four-item overflow menu that has Logs in place of Settings and Log Out. It also swallows
 * the hardware back button.
 */
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public class BaseDatabasePage : ContentPage
    {
        private FloatingActionButton m_fabScan;

        public BaseDatabasePage()
        {
            NavigationPage.SetHasNavigationBar(this, true);

            //Download Data
            ToolbarItem tbDownloadData = new ToolbarItem { Text = "Download Data", Order = ToolbarItemOrder.Secondary };
            // Bound by name like every other item, so a page model without this command leaves the
            // item inert.
            tbDownloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");
            ToolbarItems.Add(tbDownloadData);

            //Update Check
            ToolbarItem tbUpdateCheck = new ToolbarItem { Text = "Check for Updates", Order = ToolbarItemOrder.Secondary };
            tbUpdateCheck.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");
            ToolbarItems.Add(tbUpdateCheck);

            //Logs
            ToolbarItem tbLogs = new ToolbarItem { Text = "Logs", Order = ToolbarItemOrder.Secondary };
            tbLogs.SetBinding(MenuItem.CommandProperty, "LogsCommand");
            ToolbarItems.Add(tbLogs);

            //Exit
            ToolbarItem tbExit = new ToolbarItem { Text = "Exit", Order = ToolbarItemOrder.Secondary };
            tbExit.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");
            ToolbarItems.Add(tbExit);
        }

        /// <summary>
        /// Returning true marks the back press as handled, so the hardware back button does not pop
        /// these pages.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            return true;
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            // As in the other base pages, a new scan button is added on each appearance when the
            // content is a Grid, and taken out again on disappearing.
            if (Content is Grid g)
            {
                if (AppSettings.Instance.ShowCameraScanner)
                {
                    m_fabScan = new FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    g.Children.Add(m_fabScan);
                }
                else
                {
                    // Started on a pool thread and not awaited, so OnAppearing returns at once.
                    Task.Run(HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();
            if (m_fabScan != null && Content is Grid g)
                g.Children.Remove(m_fabScan);
            // Cleared only while the camera setting is on; otherwise the removed button stays
            // referenced until the next camera-mode appearance replaces it.
            if (AppSettings.Instance.ShowCameraScanner)
                m_fabScan = null;
        }
    }
}
