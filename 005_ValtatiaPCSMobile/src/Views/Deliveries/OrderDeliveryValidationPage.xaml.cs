/*
 * Code-behind for a delivery validation page that exposes its bound page model and reloads
 * deliveries through it whenever the delivery date picker loses focus, or the vehicle autocomplete
 * completes entry or changes selection.
 */
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrderDeliveryValidationPage : BasePage
    {
        public OrderDeliveryValidationPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// A direct cast: it throws if BindingContext is set to another type, and gives null if no
        /// context has been set yet.
        /// </summary>
        public OrderDeliveryValidationPageModel ViewModel => (OrderDeliveryValidationPageModel)BindingContext;

        private async void dpDeliveryDate_Unfocused(object sender, FocusEventArgs e)
        {
            try
            {
                await ViewModel.PopulateDeliveries();
            }
            catch(Exception ex) { }
        }

        private async void sacVehicle_Completed(object sender, EventArgs e)
        {
            try
            {
                await ViewModel.PopulateDeliveries();
            }
            catch (Exception ex) { }
        }

        private void sacVehicle_ValueChanged(object sender, Syncfusion.SfAutoComplete.XForms.ValueChangedEventArgs e)
        {
        }

        /// <summary>
        /// Picking a vehicle from the suggestions reloads deliveries the same way that completing
        /// entry does.
        /// </summary>
        private async void sacVehicle_SelectionChanged(object sender, Syncfusion.SfAutoComplete.XForms.SelectionChangedEventArgs e)
        {
            try
            {
                await ViewModel.PopulateDeliveries();
            }
            catch (Exception ex) { }
        }
    }
}
