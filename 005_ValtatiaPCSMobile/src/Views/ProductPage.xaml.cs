/*
 * Runs the view model's product-selection command on a tapped list row, at most once until the
 * page disappears, and passes the row index of each finished swipe to the view model.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class ProductPage : BaseScannerPage
    {
        /// <summary>
        /// Blocks further tap handling after the first tap, so rapid taps run the command once.
        /// </summary>
        private bool m_itemTapped = false;

        public ProductPage()
        {
            InitializeComponent();

            lvItems.ItemTapped += (s, e) =>
            {
                if (!m_itemTapped)
                {
                    m_itemTapped = true;

                    ViewModel.SelectedProductCommand.Execute((Product)e.ItemData);
                }
                // Cleared on every tap so the row shows no lasting selection.
                lvItems.SelectedItem = null;
            };

            lvItems.SwipeEnded += (s, e) =>
            {
                ViewModel.ItemIndex = e.ItemIndex;
            };
        }

        public ProductPageModel ViewModel
        {
            get { return (ProductPageModel)BindingContext; }
        }

        protected override void OnDisappearing()
        {
            // Re-arms tap handling for when the page is shown again.
            m_itemTapped = false;
        }
    }
}
