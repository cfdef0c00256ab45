/*
 * Main page that shows a custom toolbar title and hands its tab view control to its view model
 * each time it appears.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.XForms.TabView;
using System.Collections.Generic;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class MainPage : BasePage
    {
        List<SfTabItem> lstTabItems = new List<SfTabItem>();
        public MainPage()
        {
            
            InitializeComponent();
            this.SetValue(NavigationPage.TitleViewProperty, new ToolBarTitle());
        }

        /// <summary>
        /// Casts on each read, so a BindingContext of another type throws, and a null one yields
        /// null.
        /// </summary>
        public MainPageModel ViewModel => (MainPageModel)this.BindingContext;

        protected override void OnAppearing()
        {
            base.OnAppearing();
            // Runs after base.OnAppearing, so the binding context must already be set here or this
            // line throws.
            ViewModel.TabView = sfTabView;
        }
    }
}
