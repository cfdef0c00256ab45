/*
 * Page that passes its UI events to the view model in BindingContext. It tracks which serial entry
 * last had focus, submits the serial, and closes the popup.
 */
using System;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class RecallSubOpPage : BaseScannerPage
    {

        /// <summary>
        /// The cast throws if BindingContext is another type. If BindingContext is unset, this
        /// returns null and each handler then throws.
        /// </summary>
        public RecallSubOpPageModel ViewModel => (RecallSubOpPageModel)BindingContext;
        public RecallSubOpPage()
        {
            InitializeComponent();
        }

        private void TxtSerialNo_Focused(object sender, FocusEventArgs e)
        {
            // The sender cast means this handler must only be attached to Entry controls.
            ViewModel.SelectedEntry = (Entry)sender;
        }

        private void ButSerialOk_Clicked(object sender, EventArgs e)
        {
            ViewModel.ProcessEnteredSerial();
        }

        private void Button_Clicked(object sender, EventArgs e)
        {
            ViewModel.IsPopup = false;
        }

        private void PkrLocation_Focused(object sender, FocusEventArgs e)
        {
            // SelectedEntry stays null until a serial entry has gained focus.
            if(ViewModel.SelectedEntry != null)
            {
                ViewModel.SelectedEntry.Unfocus();
            }
        }
    }
}
