/*
 * Forwards UI events from the fulfilled-orders page to commands on its bound page model. A grid
 * tap runs the order-selection command, and changing either date picker reloads the orders.
 */
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Forms.Internals;

namespace Valtatia.PCS.Mobile.Views.Order_Picking
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FulfilledOrdersPage : BaseScannerPage
    {
        public FulfilledOrdersPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Casts BindingContext on each access, so the context must be a FulfilledOrdersPageModel
        /// before any handler fires.
        /// </summary>
        public FulfilledOrdersPageModel ViewModel
        {
            get { return (FulfilledOrdersPageModel)BindingContext; }
        }

        private void SelectOrder_GridTapped(object sender, GridTappedEventArgs e)
        {
            // The tap's event args are not passed on; the command runs with a null parameter.
            ViewModel.SelectOrderCommand.Execute(null);
        }

        private void StartDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            // The start and end date pickers both run the same reload.
            ViewModel.GetOrdersCommand.Execute(null);
        }
        private void EndDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.GetOrdersCommand.Execute(null);
        }
    }
}
