/*
 * Code-behind for a pallet location query screen that filters a pallet grid by search text and
 * records swiped rows as the selected pallet. Search bar edits set the view model's FilterText.
 * OnFilterChanged, registered as the view model's FilterTextChanged delegate, installs the view
 * model's FilterRecords predicate on the grid and refreshes it.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Models;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Pallets
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PalletLocationQueryPage : BaseScannerPage
    {
        public PalletLocationQueryPage()
        {
            InitializeComponent();
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();

            try
            {
                // Re-registered on every appearance. If BindingContext is null or of another type,
                // the failure is swallowed and filtering stays unhooked.
                ViewModel.FilterTextChanged = new PalletLocationQueryPageModel.FilterChanged(OnFilterChanged);
            }
            catch (Exception ex)
            {

            }
        }

        public PalletLocationQueryPageModel ViewModel
        {
            get
            {
                // A null BindingContext yields null, while any other type throws
                // InvalidCastException.
                return (PalletLocationQueryPageModel)this.BindingContext;
            }
        }

        void dgPallets_SwipeEnded(object sender, Syncfusion.SfDataGrid.XForms.SwipeEndedEventArgs e)
        {
            try
            {
                if (e.RowData != null)
                {
                    // Assumes every grid row is a Pallet.
                    ViewModel.SelectedPallet = (Pallet)e.RowData;
                }
            }
            catch (Exception ex)
            {
            }
        }

        private void OnFilterChanged()
        {
            try
            {
                // The grid may not have a View yet, so filtering is skipped.
                if (this.dgPallets.View != null)
                {
                    this.dgPallets.View.Filter = new Predicate<object>(ViewModel.FilterRecords);
                    this.dgPallets.View.RefreshFilter(false);
                }
            }
            catch (Exception ex) { }
        }

        private void sbFilter_TextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // Null text is passed on as an empty string, so FilterText is never null.
                if (e.NewTextValue == null)
                {
                    ViewModel.FilterText = "";

                }
                else
                {
                    ViewModel.FilterText = e.NewTextValue;

                }
            }
            catch (Exception ex) { }
        }
    }


}
