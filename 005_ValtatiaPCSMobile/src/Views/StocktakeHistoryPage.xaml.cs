/*
 * Shows stocktake history in a list, passing the first tapped stocktake to the view model's
 * selection command and storing the swiped row index on the view model. Later taps are ignored
 * until the page disappears.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.ViewModels;

using Syncfusion.ListView.XForms;

using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views {
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StocktakeHistoryPage : BaseStocktakePage {

        public StocktakeHistoryPage() {
            InitializeComponent();

            lvItems.ItemTapped += (s, e) => {
                // The flag blocks repeat taps, so the command runs once per visit.
                if (!m_itemTapped) {
                    m_itemTapped = true;
                    ViewModel.SelectedStocktakeCommand.Execute((Stocktake)e.ItemData);
                }

                // Runs on every tap, so no row stays highlighted.
                lvItems.SelectedItem = null;
            };

            lvItems.SwipeEnded += (s, e) => {
                ViewModel.ItemIndex = e.ItemIndex;
                lvItems.SelectedItem = null;
            };
        }

        public StocktakeHistoryPageModel ViewModel {
            get {
                return (StocktakeHistoryPageModel)BindingContext;
            }
        }

        protected override void OnDisappearing() {
            // Clearing the flag re-enables tapping when the page is shown again.
            m_itemTapped = false;
        }

        private bool m_itemTapped;
    }
}
