using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    /// <summary>
    /// The freight companies with orders checked out on a date: the page calls the page model's
    /// public methods directly, as its comments say.
    /// </summary>
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class DeliveryFrieghtPage : BasePage
    {
        public DeliveryFrieghtPage()
        {
            InitializeComponent();
        }

        public DeliveryFrieghtPageModel ViewModel => (DeliveryFrieghtPageModel)BindingContext;

        /// <summary>
        /// A new date is stored and the companies of that date are loaded.
        /// </summary>
        private void dpDeliveryDate_DateSelected(object sender, DateChangedEventArgs e)
        {
            ViewModel.SelectedDate = e.NewDate;
            ViewModel.UpdateDeliveryDate();
            ViewModel.LoadFrieghts();
        }

        private void sbFrieght_TextChanged(object sender, TextChangedEventArgs e)
        {
            ViewModel.Filter(e.NewTextValue);
        }

        private void btnSelect_Clicked(object sender, EventArgs e)
        {
            ViewModel.Select();
        }
    }
}
