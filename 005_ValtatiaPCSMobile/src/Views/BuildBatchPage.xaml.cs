/*
 * Code-behind for the batch-building page, which forwards user actions to its view model and keeps
 * little state of its own. The constructor sets the popup content and the list header, then
 * records the swiped row's BatchDetailsID on the view model. Date and species changes both reload
 * the batch list. Focusing the tare entry opens the tare popup instead of typing, and the manual
 * tare buttons close that popup.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    #region Code Behind

    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BuildBatchPage : BaseScannerPage
    {
        public BuildBatchPage()
        {
            InitializeComponent();
            // The popup builds its content through LoadBatchPopupTemplate each time the template
            // is instantiated.
            popup.PopupView.ContentTemplate = new DataTemplate(LoadBatchPopupTemplate);
            lstBatchDetails.HeaderTemplate = CreateBatchDetailsHeaderTemplate();

            lstBatchDetails.SwipeEnded += (s, e) =>
            {
                try
                {
                    // The swipe's ItemIndex indexes BatchDetailsList directly; a bad index or a
                    // null list throws, and the error is shown as an alert rather than ending the
                    // handler.
                    ViewModel.BatchDetailsID = ViewModel.BatchDetailsList[e.ItemIndex].BatchDetailsID;
                }
                catch (Exception ex)
                { DisplayAlert("ERROR", ex.Message, "Ok"); }
            };
        }

        #region Properties

        /// <summary>
        /// This assumes BindingContext is a BuildBatchPageModel; any other type throws on cast, and
        /// an unset context makes every handler fail.
        /// </summary>
        public BuildBatchPageModel ViewModel => (BuildBatchPageModel)BindingContext;
        #endregion

        #region Templates
        /// <summary>The select popup's batch list: header (BatchHeaderTemplate) and rows (BatchItemTemplate).</summary>
        private object LoadBatchListHeaderTemplate() => CreateBatchHeaderTemplate().CreateContent();

        private object LoadBatchListItemTemplate() => LoadDataTemplate().CreateContent();
        #endregion

        #region Event Handlers

        private void LstBatchs_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {

        }

        private void LstTareWeights_ItemTapped(object sender, Syncfusion.ListView.XForms.ItemTappedEventArgs e)
        {

        }

        private void DatepickerSelectedBatchDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.SetBatchList();
        }

        private void EntryTare_Focused(CustomEntry sender, FocusEventArgs e)
        {
            ViewModel.ShowPopup((int)PopupEnum.Tare);
            // Dropping focus lets a later tap raise Focused again and reopen the popup.
            sender.Unfocus();
        }


        private void PickerSpeciesList_SelectedIndexChanged(object sender, EventArgs e)
        {
            ViewModel.SetBatchList();
        }

        #endregion

        #endregion

        private void BtnManualTareOk_Clicked(object sender, EventArgs e)
        {
            ViewModel.SetManualTare();
            ViewModel.IsPopup = false;
        }

        private void BtnManualTareCancel_Clicked(object sender, EventArgs e)
        {
            // Cancel discards the entered tare before closing the popup.
            ViewModel.Tare = null;
            ViewModel.IsPopup = false;
        }

        private void PkrTare_SelectedIndexChanged(object sender, EventArgs e)
        {
            ViewModel.SetTare();
        }
    }
}
