/*
 * Fills the page title, labels, button captions, tab headers and message line with translated text
 * when the page reports its first load.
 */
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BuildBatchPage : BaseScannerPage
    {
        /// <summary>
        /// Runs from the scanner base page with a flag telling whether this is the page's first
        /// load.
        /// </summary>
        protected override void BeforeAppearing(bool isFirstLoad)
        {
            // Texts are set only on first load, so later appearances keep them without repeating
            // the lookups.
            if (isFirstLoad)
            {
                this.Title = Languages.Translate("BuildBatch");
                lblBatchDate.Text = Languages.Translate("Batch_Date");
                lblDescription.Text = Languages.Translate("Description");
                lblManualKill.Text = Languages.Translate("ManualKill");
                lblBatchNo.Text = Languages.Translate("BatchNo");
                lblSerialNo.Text = Languages.Translate("SerialNo");
                lblSize.Text = Languages.Translate("Size");
                lblTare.Text = Languages.Translate("Tare");
                lblWeight.Text = Languages.Translate("Weight");
                btnSelectBatch.Text = Languages.Translate("SelectBatch");
                btnAddBatch.Text = Languages.Translate("Add");
                btnNewBatch.Text = Languages.Translate("Clear");
                // Tabs are addressed by position, so the tab view must already hold at least two
                // items here or the index fails.
                sfTabView.Items[0].Title = Languages.Translate("AddBatch");
                sfTabView.Items[1].Title = Languages.Translate("BatchDetails");
                lblMessage.Text = Languages.Translate("ListOfBatchDetails");
            }
        }
    }
}
