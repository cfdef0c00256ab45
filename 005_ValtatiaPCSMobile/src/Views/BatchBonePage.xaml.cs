/*
 * Code-behind for a scanner page that forwards each button click to its BatchBonePageModel and
 * keeps the model's selected batch detail in step with grid swipes. A swipe sets
 * SelectedBatchDetail from the swiped row, and the tap gesture attached to each swipe row runs
 * DeleteItemCommand against that selection.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.SfDataGrid.XForms;
using System;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchBonePage : BaseScannerPage
    {
        /// <summary>
        /// Holds only the most recent image whose binding context changed. Each template instance
        /// overwrites it.
        /// </summary>
        private Image rightDeleteImage = null;
        public BatchBonePage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// BindingContext must already be a BatchBonePageModel before any handler runs, because
        /// every handler goes through this cast.
        /// </summary>
        public BatchBonePageModel ViewModel
        {
            get
            {
                return (BatchBonePageModel)BindingContext;
            }
        }

        private void BtnClose_Clicked(object sender, EventArgs e)
        {
            ViewModel.Close();
        }

        private void RightImageDeleteItem_BindingContextChanged(object sender, EventArgs e)
        {
            // Each swipe view the template makes gets the tap gesture once; a view that already
            // has one is skipped. The command acts on SelectedBatchDetail.
            rightDeleteImage = sender as Image;
            // This relies on the template nesting the image two levels below the row view. A
            // different layout would make this cast yield null.
            var vwRow = rightDeleteImage.Parent.Parent as global::Xamarin.Forms.View;
            if (!vwRow.GestureRecognizers.OfType<TapGestureRecognizer>().Any())
            {
                vwRow.GestureRecognizers.Add(new TapGestureRecognizer()
                {
                    Command = ViewModel.DeleteItemCommand
                });
            }
        }

        private void BtnSelectBatch_Clicked(object sender, EventArgs e)
        {
            ViewModel.SelectBatch();
        }

        private void BtnGetWeight_Clicked(object sender, EventArgs e)
        {
            ViewModel.GetWeight();
        }

        private void BtnClear_Clicked(object sender, EventArgs e)
        {
            ViewModel.Clear();
        }

        private void BtnUpload_Clicked(object sender, EventArgs e)
        {
            ViewModel.Upload();
        }

        private void BtnAdd_Clicked(object sender, EventArgs e)
        {
            ViewModel.Add();
        }

        private void BtnView_Clicked(object sender, EventArgs e)
        {
            ViewModel.View();
        }

        private void DgBatchBoneRecords_SwipeEnded(object sender, Syncfusion.SfDataGrid.XForms.SwipeEndedEventArgs e)
        {
            // Grid row indexes count the header row, so the list index is one less. For example,
            // RowIndex 3 gives BatchDetailList[2].
            var index = e.RowIndex - 1;
            // An out-of-range index, such as -1 from the header row, gives null here. The
            // selection is then cleared instead of throwing.
            if (ViewModel.BatchDetailList.ElementAtOrDefault(index) != null)
            {
                ViewModel.SelectedBatchDetail = ViewModel.BatchDetailList[index];
            }
            else
            {
                ViewModel.SelectedBatchDetail = null;
            }
        }

        private void BtnBatchViewClose_Clicked(object sender, EventArgs e)
        {
            // Unlike the other buttons, this handler only sets IsPopup to false and calls no
            // view-model method.
            ViewModel.IsPopup = false;
        }
    }
}
