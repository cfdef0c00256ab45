using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Interfaces;
using FreshMvvm;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.CommunityToolkit.UI.Views;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Application = Xamarin.Forms.Application;
using Valtatia.PCS.Mobile.ViewModels;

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
        /// The pick list's named parts; no XAML declares them for this base page, so they are built
        /// here (the page's own XAML sets the content shown).
        /// </summary>
        private Syncfusion.ListView.XForms.SfListView sfListViewPickList;
        private Grid grdPickListHeaders;
        private Label tblLocation;

        private void InitializeComponent()
        {
            sfListViewPickList = new Syncfusion.ListView.XForms.SfListView();
            tblLocation = new Label();
            grdPickListHeaders = new Grid();
            grdPickListHeaders.ColumnDefinitions.Add(new ColumnDefinition());
        }
    }
}
