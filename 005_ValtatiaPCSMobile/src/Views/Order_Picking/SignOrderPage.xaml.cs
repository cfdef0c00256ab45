/*
 * Lets a user draw a signature for an order and submit it. The submit button first copies the
 * signature pad's saved image into the view model as bytes, then runs the submit command, which
 * only shows an alert. Exceptions from either step go to the view model's exception handler. The
 * view model reads the order ID from its init data and stops with an alert when it does not parse.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.Common;
using Syncfusion.XForms.SignaturePad;

namespace Valtatia.PCS.Mobile.Views.Order_Picking
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SignOrderPage : BasePage
    {
        public SignOrderPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Throws if the binding context is some other type.
        /// </summary>
        public SignOrderPageModel ViewModel => (SignOrderPageModel)BindingContext;

        private async void btnSubmit_Clicked(object sender, EventArgs e)
        {
            try
            {
                // Awaited first so the bytes are filled before the command runs.
                await ViewModel.GetSignature(spSignature);
                ViewModel.SubmitCommand.Execute(null);
            }
            catch (Exception ex)
            {
                await ViewModel.ManageExceptions(ex);
            }
        }
    }

    public class SignOrderPageModel : BasePageModel
    {
        int m_intOrderID = 0;
        public async Task GetSignature(SfSignaturePad spPad)
        {
            spPad.Save();
            Stream stream = await ((StreamImageSource)spPad.ImageSource).Stream(new global::System.Threading.CancellationToken());
            // The buffer is sized from the stream length and filled by a single Read call.
            m_bySignature = new byte[stream.Length];
            stream.Read(m_bySignature, 0, m_bySignature.Length);
        }

        public Command SubmitCommand { get; }

        byte[] m_bySignature = new byte[] { };
        private async void Submit()
        {
            await Alert("Submitted!");
        }

        public SignOrderPageModel()
        {
            SubmitCommand = new Command(Submit);
        }

        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                // Text such as "12a" fails the parse, leaving m_intOrderID at 0.
                if (!int.TryParse(initData.ToString(), out m_intOrderID))
                {
                    await Alert("OrderID is invalid!");
                    return;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                // Runs after success, a parse failure or an exception.
                ScreenFinished();
            }
        }
    }
}
