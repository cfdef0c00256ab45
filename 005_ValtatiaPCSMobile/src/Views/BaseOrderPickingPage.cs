/*
 * Builds the order picking page. It takes an OrderPickingPageModel from the FreshMvvm container,
 * links the model to the page and makes it the binding context before the XAML markup is loaded,
 * then sizes the first header column from the location table. Its secondary toolbar menu holds an
 * optional Add Container item plus download, update, settings, logs, log out and exit items, each
 * bound by name to the model's commands. OnAppearing adds a Scan floating button or opens the
 * hardware scanner, and OnDisappearing removes that button again.
 */
namespace Valtatia.PCS.Mobile.Views
{
    using global::Xamarin.Forms;
    using FreshMvvm;
    using Valtatia.PCS.Mobile.ViewModels;

    public partial class BaseOrderPickingPage : ContentPage
    {
        public BaseOrderPickingPage()
        {
            viewModel = FreshIOC.Container.Resolve<OrderPickingPageModel>();
            // The model's Page property is set to this page, giving the model a reference to the
            // page it drives.
            viewModel.Page = this;
            // The binding context is set before InitializeComponent so bindings declared in the
            // XAML find the model as they are created. The toolbar items added below also resolve
            // their command names against it.
            BindingContext = viewModel;
            InitializeComponent();

            // Runs after InitializeComponent, because the named grid and table exist only then.
            // Width is not measured yet at this point (-1), which GridLength refuses: 0 until then.
            grdPickListHeaders.ColumnDefinitions[0].Width = new GridLength(global::System.Math.Max(0d, tblLocation.Width), GridUnitType.Absolute);

            NavigationPage.SetHasNavigationBar(this, true);

            // The setting is read once, in the constructor, so changing it later affects only
            // pages built afterwards. When it is on, Add Container is the first menu item.
            if (Helpers.AppSettings.Instance.EnableContainerManagement)
            {
                var AddContainer = new ToolbarItem
                {
                    Text = "Add Container",
                    Order = ToolbarItemOrder.Secondary
                };

                AddContainer.SetBinding(MenuItem.CommandProperty, "AddContainerCommand");

                ToolbarItems.Add(AddContainer);
            }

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

            var ViewLogs = new ToolbarItem
            {
                Text = "Logs",
                Order = ToolbarItemOrder.Secondary
            };

            ViewLogs.SetBinding(MenuItem.CommandProperty, "LogsCommand");

            ToolbarItems.Add(ViewLogs);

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
            // When the content is not a Grid, nothing beyond the base call happens.
            if (Content is Grid content)
            {
                if (Helpers.AppSettings.Instance.ShowCameraScanner)
                {
                    // Created afresh on each appearance and added to the grid; OnDisappearing
                    // takes it out again.
                    m_fabScan = new Controls.FloatingActionButton { Text = "Scan" };
                    m_fabScan.SetBinding(Syncfusion.XForms.Buttons.SfButton.CommandProperty, "CameraScannerCommand");
                    content.Children.Add(m_fabScan);
                }
                else
                {
                    // The task is not awaited, so the open runs on the thread pool while the page
                    // finishes appearing.
                    _ = global::System.Threading.Tasks.Task.Run(Helpers.HardwareScanner.OpenAsync);
                }
            }
        }

        protected override void OnDisappearing()
        {
            base.OnDisappearing();

            // The button is taken out of the grid's children and the field reference dropped.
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
        /// The Scan button added in the latest appearance, kept so OnDisappearing removes the same
        /// instance. It is null before the first appearance and after OnDisappearing clears it.
        /// </summary>
        private Controls.FloatingActionButton m_fabScan;
    }
}
