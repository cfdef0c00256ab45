/*
 * Scanner page for delivery validation that forwards the index of each swiped scan row to its view
 * model and clears the list's selection.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.ComboBox;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DeliveryValidationPage : BaseScannerPage
    {
        public DeliveryValidationPage()
        {
            InitializeComponent();

            // Stores the index before clearing the selection, so the swiped row is not left
            // selected.
            lstScans.SwipeEnded += (object s, Syncfusion.ListView.XForms.SwipeEndedEventArgs e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
                lstScans.SelectedItem = null;
            };
        }

        /// <summary>
        /// The direct cast throws if BindingContext holds another type, and yields null while it is
        /// unset.
        /// </summary>
        public DeliveryValidationPageModel ViewModel => 
            (DeliveryValidationPageModel) BindingContext;
    }
}
