/*
 * Code-behind for a delivery page whose two buttons each pass the signature control to the view
 * model, then run a submit or reprint command.
 */
using System;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Proof_Of_Delivery
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProofOfDeliveryPage : BasePage
    {
        public ProofOfDeliveryPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Hard cast, so a BindingContext of another type throws when this is read.
        /// </summary>
        public ProofOfDeliveryPageModel ViewModel => (ProofOfDeliveryPageModel)BindingContext;

        private async void btnSubmit_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Awaited first, so the command runs only after the signature step has finished.
                await ViewModel.GetSignature(spSignature);
                ViewModel.PODCommand.Execute(null);
            }
            catch (Exception ex)
            {
                // Catches failures from either step, which an async void handler would otherwise
                // let escape.
                await ViewModel.ManageExceptions(ex, "",true);
            }

        }

        private async void btnReprintInvoice_Clicked(object sender, EventArgs e)
        {
            try
            {
                await ViewModel.GetSignature(spSignature);
                ViewModel.PrintInvoiceCommand.Execute(null);
            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex, "", true);
            }
        }
    }
}
