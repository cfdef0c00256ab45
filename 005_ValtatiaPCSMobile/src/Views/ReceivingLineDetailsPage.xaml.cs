/*
 * Code-behind for a receiving-line detail page that copies user input into its bound view model.
 * Every handler reaches the view model through ViewModel, so it expects BindingContext to be a
 * ReceivingLineDetailsPageModel. Batch choice follows a popup flow: the select button opens it,
 * the batch date picker loads that day's batches from SQL Server, a tap marks one, and OK copies
 * it back and closes the popup.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ReceivingLineDetailsPage : BasePage
    {
        public ReceivingLineDetailsPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// An unchecked cast that re-reads BindingContext on every access, so it always reflects
        /// the current binding.
        /// </summary>
        public ReceivingLineDetailsPageModel ViewModel { get => (ReceivingLineDetailsPageModel)BindingContext; }

        private void TxtBatchNumber_TextChanged(object sender, TextChangedEventArgs e)
        {
            ViewModel.BatchNo = e.NewTextValue;
        }

        private void ButBatchSelect_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = true;
        }

        private void BatchInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Batch Number", "Ok");
        }

        private void TempInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Temperature", "Ok");
        }

        private void ProdDateInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Production Date", "Ok");
        }

        private void ExpDateInfoTap_Tapped(object sender, EventArgs e)
        {
            DisplayAlert("Information", "Expirey Date", "Ok");
        }

        private void ButOrderLock_Clicked(object sender, EventArgs e)
        {
                // Flips the lock and then sets the label from the new state: locked shows "LOCK",
                // unlocked shows "CLEAR".
                ViewModel.IsOrderLocked = !ViewModel.IsOrderLocked;
                ViewModel.IsOrderLockedText = ViewModel.IsOrderLocked ? "LOCK" : "CLEAR";
        }

        private void DatePickerProdDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.ProdDate = e.NewDate;
        }

        private void DatePickerExpiryDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.ExpDate = e.NewDate;
        }

        private void DatePickerBatchDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.BatchDate = e.NewDate;
            // Reloads the batch list on each date change, querying with the date stored on the
            // line above.
            ViewModel.BatchList = DBSQLBatch.GetBatchByDate(MyDeclaration.SQLConnectionString, ViewModel.BatchDate);
        }

        private void BatchNumbers_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {
            // A tap on anything that is not a Batch leaves the earlier selection in place.
            if (e.ItemData is Databases.Models.Batch)
            {
                ViewModel.SelectedBatch = e.ItemData as Databases.Models.Batch;
            }
        }

        private void ButOkBatch_Clicked(object sender, EventArgs e)
        {
            // If nothing was tapped, OK only closes the popup, and the batch date and number stay
            // as they were.
            if (ViewModel.SelectedBatch != null)
            {
                ViewModel.BatchDate = ViewModel.SelectedBatch.BatchDate;
                ViewModel.BatchNo = ViewModel.SelectedBatch.BatchNo.ToString();
            }
            ViewModel.IsPopup = false;
        }
    }
}
