/*
 * Scanner page that lists batch products and hands a tapped item to its page model's Select,
 * letting only one tap through.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Views.Products;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Products
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchProductPage : BaseScannerPage
    {
        /// <summary>
        /// Set by the first handled tap; while it stays true, later taps skip Select.
        /// </summary>
        bool m_itemTapped;
        public BatchProductPage()
        {
            InitializeComponent();

            lvItems.ItemTapped += (s, e) =>
            {
                if (!m_itemTapped)
                {
                    m_itemTapped = true;
                    ViewModel.Select((BatchProductTemplate)e.ItemData);
                }

                // Runs on every tap, handled or not, so no row stays selected.
                lvItems.SelectedItem = null;
            };

        }

        /// <summary>
        /// Hard cast: a BindingContext of any other type throws here.
        /// </summary>
        public BatchProductPageModel ViewModel => (BatchProductPageModel)BindingContext;
    }
}
