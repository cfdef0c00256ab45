/*
 * Opens a scan popup for a tapped validated order item; if opening the popup throws, the page
 * model reloads the current order.
 */
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Newtonsoft.Json;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]

    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        private async void LvValidatedOrderItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            try
            {
                // A tapped row whose data isn't a ValidatedOrderItemModel becomes null here.
                var orderItem = e.DataItem as ValidatedOrderItemModel;

                // Null and empty items open no popup.
                if (orderItem == null || orderItem.IsEmpty)
                    return;

                // Any exception from this push triggers the reload in the catch block.
                await PopupNavigation.Instance.PushAsync(new ValidateSMSScanItemPage(orderItem));

            }
            catch (Exception ex)
            {
                //reload the content
                (BindingContext as ValidateSMSOrderDetailsPageModel).RefreshCurrentOrder();
            }
        }
    }
}
