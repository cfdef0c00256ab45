using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Interfaces;
using FreshMvvm;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Application = Xamarin.Forms.Application;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class BaseOrderPickingPage : ContentPage
    {
        /// <summary>
        /// Holds the resolved page model so subclasses and callers can reach it without casting
        /// BindingContext.
        /// </summary>
        public OrderPickingPageModel viewModel;
        public bool IsListView { get { return sfListViewPickList.IsVisible; } }

        /// <summary>
        /// The page model is resolved and given this page before InitializeComponent, so XAML
        /// bindings find their context when they are created.
        /// </summary>
        public BaseOrderPickingPage()
        {
            viewModel = FreshIOC.Container.Resolve<OrderPickingPageModel>();
            viewModel.Page = this;
            BindingContext = viewModel;
            InitializeComponent();

            // Runs after InitializeComponent, because the named grid and table exist only then.
            // Width may not be measured yet at this point.
            grdPickListHeaders.ColumnDefinitions[0].Width = new GridLength(tblLocation.Width, GridUnitType.Absolute);
        }
    }
}
