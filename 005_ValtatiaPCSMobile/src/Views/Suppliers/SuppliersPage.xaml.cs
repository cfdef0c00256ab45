/*
 * Runs the selection command once per visit to the page when a list item is tapped, ignoring
 * further taps until the page disappears.
 */
using Syncfusion.XForms.TextInputLayout;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.ViewModels;

namespace Valtatia.PCS.Mobile.Views.Suppliers
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SuppliersPage : BasePage
    {
        /// <summary>
        /// Set by the first handled tap and cleared in OnDisappearing.
        /// </summary>
        private bool m_itemTapped;
        public SuppliersPage()
        {
            InitializeComponent();

            lvItems.ItemTapped += (s, e) =>
            {
                if (!m_itemTapped)
                {
                    m_itemTapped = true;
                    ViewModel.SelectItemCommand.Execute(e.ItemData);
                }
                // Clears the selection after every tap, handled or ignored, so no row stays
                // selected.
                lvItems.SelectedItem = null;
            };
        }

        public SuppliersPageModel ViewModel => (SuppliersPageModel)BindingContext;

        protected override void OnDisappearing()
        {
            // Lets taps be handled again once the page leaves view.
            m_itemTapped = false;
        }
    }
}
