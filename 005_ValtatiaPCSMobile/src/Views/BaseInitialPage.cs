/*
 * Builds a content page whose secondary toolbar menu has items for data download, database
 * settings, updates, settings, ping testing, logs, SQLite logs, license check, settings backup and
 * exit. Each item is bound by name to a command on the page's binding context. When the page
 * appears with a Grid as its content, it either adds a Scan floating button or, with the camera
 * scanner setting off, starts opening the hardware scanner in the background. OnAppearing and
 * OnDisappearing work as a pair through m_fabScan, so the button they add is removed again. The
 * hardware back button is consumed.
 */
namespace Valtatia.PCS.Mobile.Views
{
    using global::Xamarin.Forms;

    public class BaseInitialPage : ContentPage
    {
        public BaseInitialPage()
        {
            // Turns the navigation bar on, which is where the toolbar items added below are
            // reached.
            NavigationPage.SetHasNavigationBar(this, true);

            var downloadData = new ToolbarItem
            {
                Text = "Download Data",
                Order = ToolbarItemOrder.Secondary
            };

            // The binding path is only a property name, resolved against the object that is the
            // page's binding context. A derived page's model must expose DownloadDataCommand and
            // the other names below for these items to do anything.
            downloadData.SetBinding(MenuItem.CommandProperty, "DownloadDataCommand");

            // Items show in the menu in the order they are added to ToolbarItems, so this sequence
            // sets the menu order.
            ToolbarItems.Add(downloadData);

            var databasesSettings = new ToolbarItem
            {
                Text = "Database Settings",
                Order = ToolbarItemOrder.Secondary
            };

            databasesSettings.SetBinding(MenuItem.CommandProperty, "DatabaseSettingCommand");

            ToolbarItems.Add(databasesSettings);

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

            var PingTestingSetting = new ToolbarItem
            {
                Text = "Ping Tester",
                Order = ToolbarItemOrder.Secondary
            };

            PingTestingSetting.SetBinding(MenuItem.CommandProperty, "PingTestingCommand");
            ToolbarItems.Add(PingTestingSetting);

            var Logs = new ToolbarItem
            {
                Text = "Logs",
                Order = ToolbarItemOrder.Secondary
            };

            Logs.SetBinding(MenuItem.CommandProperty, "LogsCommand");

            ToolbarItems.Add(Logs);

            var SqliteLogs = new ToolbarItem
            {
                Text = "Sqlite Logs",
                Order = ToolbarItemOrder.Secondary
            };

            SqliteLogs.SetBinding(MenuItem.CommandProperty, "SqliteLogsCommand");

            ToolbarItems.Add(SqliteLogs);

            var license = new ToolbarItem
            {
                Text = "Check License",
                Order = ToolbarItemOrder.Secondary
            };

            license.SetBinding(MenuItem.CommandProperty, "LicenseCommand");

            ToolbarItems.Add(license);

            ToolbarItem BackupButton = new ToolbarItem();
            BackupButton.Text = "Backup/Load Settings";
            BackupButton.Order = ToolbarItemOrder.Secondary;
            BackupButton.SetBinding(MenuItem.CommandProperty, "BackupSettingsCommand");
            ToolbarItems.Add(BackupButton);

            var CloseApplication = new ToolbarItem
            {
                Text = "Exit",
                Order = ToolbarItemOrder.Secondary
            };
            CloseApplication.SetBinding(MenuItem.CommandProperty, "CloseAppCommand");

            ToolbarItems.Add(CloseApplication);

        }

        /// <summary>
        /// Returning true marks the back press as handled, so the hardware back button does not pop
        /// this page.
        /// </summary>
        protected override bool OnBackButtonPressed() => true;

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // When the page content is not a Grid, neither the button nor the hardware scanner is
            // set up.
            if (Content is Grid content)
            {
                if (Helpers.AppSettings.Instance.ShowCameraScanner)
                {
                    // A new button is created and added on every appearance; OnDisappearing takes
                    // it out of the grid again.
                    m_fabScan = new Controls.FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    content.Children.Add(m_fabScan);
                }
                else
                {
                    // The task is discarded rather than awaited, so OnAppearing returns at once
                    // while the hardware scanner opens on a thread-pool thread.
                    _ = global::System.Threading.Tasks.Task.Run(Helpers.HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // The setting is read again here, so toggling it while the page is visible changes
            // whether the button is removed.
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
        /// Holds the button added in the latest OnAppearing so OnDisappearing removes that same
        /// instance. It is null before the first appearance and after OnDisappearing clears it.
        /// </summary>
        private Controls.FloatingActionButton m_fabScan;
    }
}
