/*
 * Code-behind that forwards page events to the OrderDeliveryValidatePageModel held in
 * BindingContext. List swipes, buttons and the date picker call into the view model, and the
 * transport company picker is kept in step with ViewModel.TransportCompany in both directions, but
 * only while SelectTransportCompany is true.
 */
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.Databases.Models;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        public OrderDeliveryValidatePage()
        {
            InitializeComponent();

            // The item swiped on becomes the view model's selected delivery.
            slvList.SwipeEnded += (s, e) => ViewModel.SelectedDeliveryValidated = (DeliveryValidated)e.ItemData;
        }

        /// <summary>
        /// Casts on every access, so BindingContext must be an OrderDeliveryValidatePageModel
        /// before any handler runs.
        /// </summary>
        public OrderDeliveryValidatePageModel ViewModel => (OrderDeliveryValidatePageModel)BindingContext;

        void btnClose_Clicked(object sender, EventArgs e) => ViewModel.PopupClose();

        void btnDeliveryInfo_Clicked(object sender, EventArgs e) => ViewModel.PopupOpen(0, "");

        void btnSerial_Clicked(object sender, EventArgs e) => ViewModel.PopupOpen(1, "");

        async void dpDeliveryDate_Unfocused(object sender, FocusEventArgs e)
        {
            try
            {

                // Deliveries reload after the date picker loses focus; any exception is caught and
                // dropped, so a failed reload leaves the current list.
                await ViewModel.PopulateDeliveries();

            }
            catch (Exception)
            {
            }
        }

        private void pTransportCompany_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (ViewModel.SelectTransportCompany)
                {
                    TransportCompanyPicker = (global::Xamarin.Forms.Picker)sender;

                    if (TransportCompanyPicker != null)
                    {
                        // A null SelectedItem throws here and lands in the empty catch, leaving
                        // TransportCompany unchanged.
                        ViewModel.TransportCompany = TransportCompanyPicker.SelectedItem.ToString();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        global::Xamarin.Forms.Picker TransportCompanyPicker;

        private void pTransportCompany_BindingContextChanged(object sender, EventArgs e)
        {
            try
            {
                if (ViewModel.SelectTransportCompany)
                {
                    TransportCompanyPicker = (global::Xamarin.Forms.Picker)sender;

                    if (TransportCompanyPicker != null)
                    {
                        // The reverse of the selection handler: pushes the view model's value into
                        // the picker.
                        TransportCompanyPicker.SelectedItem = ViewModel.TransportCompany;
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
