/*
 * Builds a content page with a secondary toolbar menu of download, update check, settings, log out
 * and exit items, each bound by name to a command on the binding context. Every time it appears,
 * it starts opening the hardware scanner on a background task, with no camera scanner setting
 * check and no Grid requirement. The hardware back button is consumed.
 */
namespace Valtatia.PCS.Mobile.Views
{
    using global::System.Threading.Tasks;
    using Helpers;
    using global::Xamarin.Forms;

    public class BasePage : ContentPage
    {
        public BasePage()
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
            // The returned task is discarded, so appearing does not wait for the scanner to open.
            _ = Task.Run(HardwareScanner.OpenAsync);
        }

        /// <summary>
        /// True means the back press is handled, so the hardware back button does not pop the page.
        /// </summary>
        protected override bool OnBackButtonPressed() => true;
    }

}
