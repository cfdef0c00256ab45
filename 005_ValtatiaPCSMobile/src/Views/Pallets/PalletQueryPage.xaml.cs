/*
 * Page code-behind derived from BasePage whose constructor only builds the layout declared in its
 * XAML.
 */
using Valtatia.Xamarin.HardwareBarcode;
using Valtatia.Barcoding;
using Syncfusion.Licensing;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Pallets
{
    public partial class PalletQueryPage : BasePage
    {
        public PalletQueryPage()
        {
            // Named XAML elements stay null until this call creates them.
            InitializeComponent();
        }
    }
}
