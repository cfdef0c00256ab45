/*
 * Code-behind for a scanner page whose binding context is a CarcassReceivePageModel; it passes
 * button clicks, picker focus, kill-number entry completion and grid swipes on to that view model.
 * When the images in a grid row's swipe template are bound, their containers get tap recognizers
 * wired to the delete and edit commands, and SwipeEnded records which item was swiped so those
 * commands act on it. On appearing, the page gives its data grid to the view model. Each event
 * handler catches any exception and hands it to ManageExceptionsNonAsync rather than letting it
 * escape.
 */
using System;
using System.Linq;
using Valtatia.Common;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CarcassReceivePage : BaseScannerPage
    {
        public CarcassReceivePage()
        {
            InitializeComponent();
        }

        #region Properties

        private Image rightImage;
        private Image leftImage;

        /// <summary>
        /// Casts the current BindingContext on every read, so an unset context gives null and a
        /// context of another type throws InvalidCastException; inside the handlers either failure
        /// lands in the catch blocks.
        /// </summary>
        public ViewModels.CarcassReceivePageModel ViewModel
        {
            get
            {
                return (ViewModels.CarcassReceivePageModel)BindingContext;
            }
        }

        #endregion

        #region Events

        private void RightImage_BindingContextChanged(object sender, EventArgs e)
        {
            try
            {
                // Each swipe view gets the tap recognizer once; a view that already has one is
                // skipped, so a rebinding does not add another recognizer and fire DeleteCommand
                // repeatedly.
                this.rightImage = sender as Image;
                // Goes two levels up from the image to reach the view that receives the tap, so
                // the image must stay nested exactly two levels deep in the swipe template.
                View vwRight = (this.rightImage.Parent.Parent) as View;
                if (!vwRight.GestureRecognizers.OfType<TapGestureRecognizer>().Any())
                {
                    vwRight.GestureRecognizers.Add(new TapGestureRecognizer { Command = ViewModel.DeleteCommand });
                }
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }

        private void DgBatchDetailItems_SwipeEnded(object sender, Syncfusion.SfDataGrid.XForms.SwipeEndedEventArgs e)
        {
            // required to be able to update/delete correct row
            try
            {
                // The grid's RowIndex counts the header row as 0, so subtracting 1 gives the
                // item's position; swiping the third data row gives RowIndex 3 and ItemIndex 2.
                ViewModel.ItemIndex = e.RowIndex - 1;
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }


        protected override void OnAppearing()
        {
            try
            {
                base.OnAppearing();

                // Set on every appearance, not only once, so the view model holds this page's grid
                // after navigating back here as well.
                ViewModel.BatchDetailsDataGrid = dgBatchDetailItems;
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }

        private void ButCancel_Clicked(object sender, EventArgs e)
        {
            try
            {
                ViewModel.ClosePopup();
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }

        private void LeftImage_BindingContextChanged(object sender, EventArgs e)
        {
            try
            {
                // Same once-per-view rule as the delete image, here wiring EditCommand.
                this.leftImage = sender as Image;
                // The same two-level nesting rule applies to the edit image.
                View vwLeft = (this.leftImage.Parent.Parent) as View;
                if (!vwLeft.GestureRecognizers.OfType<TapGestureRecognizer>().Any())
                {
                    vwLeft.GestureRecognizers.Add(new TapGestureRecognizer { Command = ViewModel.EditCommand });
                }
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }

        private void ButDone_Clicked(object sender, EventArgs e)
        {
            try
            {
                ViewModel.UpdateCommand.Execute(null);
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }

        private void Picker_Focused(Picker sender, FocusEventArgs e)
        {
            try
            {
                if (sender != null)
                {
                    // A null sender is ignored, so the previously focused picker stays selected.
                    ViewModel.SelectedPicker = sender;
                }
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }


        private void TxtKillNo_Completed(Custom_Classes.CustomSelectAllEntry sender, EventArgs e)
        {
            try
            {
                // Pressing Completed passes the kill number currently bound in the view model, not
                // the entry's own text.
                ViewModel.NewKillNumber(ViewModel.KillNo);
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }


        #endregion

        private void ButAddDone_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Adds the bound kill number through the view model.
                ViewModel.AddNewKillNumberAsync(ViewModel.KillNo);
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }

        private void ButComplete_Clicked(object sender, EventArgs e)
        {
            try
            {
                ViewModel.Complete();
            }
            catch (Exception ex)
            {
                ViewModel.ManageExceptionsNonAsync(ex);
            }
        }
    }
}
