/*
 * Code-behind for a page that reports user interaction on its input controls to the bound view
 * model. Every handler first gives the view model this page's ContentPanel as MainGrid if it has
 * none yet, then passes the sending control to SetCurrentControl. Only the focus handler also
 * calls SetCurrentControlError. The view model is read from BindingContext on each access, so the
 * context must be set before any handler fires.
 */
using Valtatia.PCS.Mobile.ViewModels;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MSALotPage : BasePage
    {
        /// <summary>
        /// The cast throws if BindingContext holds another type. A null context yields null here,
        /// and each handler then fails at its first MainGrid access.
        /// </summary>
        public MSALotPageModel ViewModel => (MSALotPageModel)BindingContext;

        public MSALotPage()
        {
            InitializeComponent();
        }

        private void Control_Focused(object sender, FocusEventArgs e)
        {
            // MainGrid is filled on the first event, after InitializeComponent has built
            // ContentPanel, and is not replaced once set.
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
            ViewModel.SetCurrentControlError(sender);
        }

        private void PkrBreed_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
        }

        /// <summary>
        /// Checkbox state changes and picker completions follow the focus pattern without the error
        /// call.
        /// </summary>
        private void ChkHGP_StateChanged(object sender, Syncfusion.XForms.Buttons.StateChangedEventArgs e)
        {
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
        }

        private void ChkRinse_StateChanged(object sender, Syncfusion.XForms.Buttons.StateChangedEventArgs e)
        {
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
        }

        private void ChkMFV_StateChanged(object sender, Syncfusion.XForms.Buttons.StateChangedEventArgs e)
        {
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
        }

        private void Pkrhung_Completed(object sender, EventArgs e)
        {
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
        }

        private void ChkSaleyard_StateChanged(object sender, Syncfusion.XForms.Buttons.StateChangedEventArgs e)
        {
            if (ViewModel.MainGrid == null)
            {
                ViewModel.MainGrid = this.ContentPanel;
            }
            ViewModel.SetCurrentControl(sender);
        }
    }
}
