using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    /// <summary>
    /// The page of BatchTransferPageModel (found by MyFreshPageModelMapper); scans reach the page
    /// model through BaseScannerPage.
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchTransferPage : BaseScannerPage
    {
        public BatchTransferPage()
        {
            InitializeComponent();
        }
    }
}
