/*
 * Base page for download screens. It builds a six-item overflow menu of download, database
 * settings, ping test, logs, update check and exit commands, each bound by name to the page model.
 * It blocks the hardware back button and has no scanner handling.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public class BaseDownloadPage : ContentPage
    {
        /// <summary>
        /// Each item's command is resolved whenever the BindingContext is set, so building the
        /// bindings before a page model is attached is fine. An item whose command name is missing
        /// on the page model shows but does nothing.
        /// </summary>
        public BaseDownloadPage()
        {
            NavigationPage.SetHasNavigationBar(this, true);

            //Download Data
            ToolbarItem tbDownloadData = new ToolbarItem { Text = "Download Data", Order = ToolbarItemOrder.Secondary };
            tbDownloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");
            ToolbarItems.Add(tbDownloadData);

            //Database Settings
            ToolbarItem tbDatabaseSettings = new ToolbarItem { Text = "Database Settings", Order = ToolbarItemOrder.Secondary };
            tbDatabaseSettings.SetBinding(MenuItem.CommandProperty, "DatabaseSettingCommand");
            ToolbarItems.Add(tbDatabaseSettings);

            //Ping Tester
            ToolbarItem tbPingTesting = new ToolbarItem { Text = "Ping Tester", Order = ToolbarItemOrder.Secondary };
            tbPingTesting.SetBinding(MenuItem.CommandProperty, "PingTestingCommand");
            ToolbarItems.Add(tbPingTesting);

            //Logs
            ToolbarItem tbLogs = new ToolbarItem { Text = "Logs", Order = ToolbarItemOrder.Secondary };
            tbLogs.SetBinding(MenuItem.CommandProperty, "LogsCommand");
            ToolbarItems.Add(tbLogs);

            //Update Check
            ToolbarItem tbUpdateCheck = new ToolbarItem { Text = "Check for Updates", Order = ToolbarItemOrder.Secondary };
            tbUpdateCheck.SetBinding(MenuItem.CommandProperty, "CheckForUpdateCommand");
            ToolbarItems.Add(tbUpdateCheck);

            //Exit
            ToolbarItem tbExit = new ToolbarItem { Text = "Exit", Order = ToolbarItemOrder.Secondary };
            tbExit.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");
            ToolbarItems.Add(tbExit);
        }

        /// <summary>
        /// Back presses are consumed here, so leaving a download page depends on a toolbar command
        /// or the page model's own navigation.
        /// </summary>
        protected override bool OnBackButtonPressed()
        {
            return true;
        }
    }
}
