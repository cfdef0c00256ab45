/*
 * Code-behind for a batch-selection page that forwards UI events to the SelectBatchPageModel held
 * in BindingContext. Leaving the date picker reloads the batch list. The add button opens a popup.
 * Close or OK either hides the popup or adds a batch, then unfocuses the entry the view model last
 * recorded as focused. Tapping a data row selects the view model's current batch. Each handler
 * hands exceptions to the view model's exception handlers.
 */
using System;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.SfDataGrid.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SelectBatchPage : BasePage
    {
        public SelectBatchPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Casts on every access, so handlers always see the current BindingContext.
        /// </summary>
        public SelectBatchPageModel ViewModel => (SelectBatchPageModel)BindingContext;

        /// <summary>
        /// date changed
        /// </summary>
        private async void DatePickerBatchDate_Unfocused(object sender, FocusEventArgs e)
        {
            try
            {
                // Runs when the picker loses focus, using BatchDate as bound at that moment.
                await ViewModel.GetBatchListAsync(ViewModel.BatchDate);
            }
            catch (Exception ex)
            {
                // The handler is async void, so an exception escaping it could not be observed by
                // the caller; it must be caught here.
                await ViewModel.ManageExceptions(ex, "", true);
            }
        }

        /// <summary>
        /// entry focused
        /// </summary>
        private void SelectEntry_Focused(Entry sender, FocusEventArgs e)
        {
            try
            {
                // Remembered so Close and OK can later unfocus this entry.
                ViewModel.SelectedEntry = sender;
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex, "", true);
            }
        }
        /// <summary>
        /// open popup
        /// </summary>
        private void BtnAddBatch_Clicked(object sender, EventArgs e)
        {
            try
            {
                ViewModel.IsPopup = true;
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex, "", true);
            }
        }
        /// <summary>
        /// close popup
        /// </summary>
        private void Close_Clicked(object sender, EventArgs e)
        {
            try
            {
                ViewModel.IsPopup = false;
                // Null until an entry has received focus.
                if (ViewModel.SelectedEntry != null)
                {
                    ViewModel.SelectedEntry.Unfocus();
                }
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex, "", true);
            }
        }
        private void ButOk_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Unlike Close, this handler does not clear IsPopup itself.
                ViewModel.AddNewBatch();
                if (ViewModel.SelectedEntry != null)
                {
                    ViewModel.SelectedEntry.Unfocus();
                }
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex, "", true);
            }
        }

        private void DgBatchItems_GridTapped(object sender, GridTappedEventArgs e)
        {
            try
            {
                // Skips row index 0 (the header row), so tapping the header selects nothing.
                if (e.RowColumnIndex.RowIndex > 0)
                {
                    // Acts on the view model's SelectedBatch, not on the row read from e.
                    if (ViewModel.SelectedBatch != null)
                    {
                        ViewModel.SelectBatch(ViewModel.SelectedBatch);
                    }
                }
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex, "", true);
            }
        }
    }
}
