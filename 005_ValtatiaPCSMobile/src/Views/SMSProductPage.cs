/*
 * Page built from compiled XAML, exposing its binding context as the SMS product page model.
 */
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.iOSSpecific;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SMSProductPage :  BasePage
    {
        public SMSProductPage()
        {
            InitializeComponent();
        
        }

        /// <summary>
        /// The cast yields null while BindingContext is unset, and throws if another type is bound.
        /// </summary>
        public SMSProductPageModel ViewModel => (SMSProductPageModel)BindingContext;
        
    }
}
