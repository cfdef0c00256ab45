using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Modals
{
    /// <summary>
    /// Interaction logic for add new batch popup
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class NewBatchModal: Modal
    {
        /// <summary>
        /// Ctor
        /// </summary>
        public NewBatchModal()
        {
            // Builds the XAML tree; the entries and buttons bind to NewBatchNo,
            // NewBatchDescription and the popup commands on the inherited view model.
            InitializeComponent();
        }

        private void butCancel_Clicked(object sender, EventArgs e)
        {

        }

        private void butOk_Clicked(object sender, EventArgs e)
        {

        }
    }
}
