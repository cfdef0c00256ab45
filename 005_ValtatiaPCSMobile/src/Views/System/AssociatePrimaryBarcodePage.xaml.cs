/*
 * Lets a tapped product's EAN barcode be copied into the bound view model, raising its IsPopup
 * flag, while the cancel button lowers that flag again.
 */
using System;
using Xamarin.Forms;

using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.System
{
	[XamlCompilation(XamlCompilationOptions.Compile)]
	public partial class AssociatePrimaryBarcodePage : BaseScannerPage
	{
		public AssociatePrimaryBarcodePage()
		{
			InitializeComponent ();
		}

        /// <summary>
        /// Casts BindingContext on every access, so a context of another type throws
        /// InvalidCastException and an unset one yields null.
        /// </summary>
        public AssociatePrimaryBarcodePageModel ViewModel { get => (AssociatePrimaryBarcodePageModel)BindingContext; }
        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void LvItems_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            if (e.ItemData != null)
            {
                // The tapped data is assumed to be a Product; any other item type throws here.
                Product item = (Product)e.ItemData;
                ViewModel.ProductEANBarcode = item.ProductEANBarcode;
                // The barcode is assigned first, so it is already set when IsPopup turns true.
                ViewModel.IsPopup = true;
            }
        }
    }
}
