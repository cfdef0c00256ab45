/*
 * Builds a BatchPickPage from its compiled XAML markup, with no arguments needed.
 */
using Valtatia.PCS.Mobile.Models;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchPickPage : BaseScannerPage
    {
        /// <summary>
        /// InitializeComponent creates the XAML-declared controls; named elements are null before
        /// it runs.
        /// </summary>
        public BatchPickPage() => InitializeComponent();
    }
}
