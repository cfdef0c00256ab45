/*
 * Builds the view tree in code, binding controls by property name; the popup wraps the main
 * content, and the loading overlay, added last, draws above it.
 */
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	/// <summary>
	/// The page's layout: the named lists the other pieces use, the destination and dispatch
	/// buttons, the transfer list with its row template, and the popup listing the destinations.
	/// </summary>
	public partial class StockTransferPage : BaseStockTransferPage
	{
		#region Named views
		private SfListView lvStockTransfers;
		private SfListView lvStockTransfersMM;
		#endregion

		private void InitializeComponent()
		{
			Resources = new ResourceDictionary();
			Resources.Add("notConvert", new NotConverter());

			Button butLocation = new Button();
			butLocation.SetBinding(Button.TextProperty, "LocationText");
			butLocation.SetBinding(Button.CommandProperty, "LocationCommand");
			Button butDispatch = new Button();
			butDispatch.SetBinding(Button.TextProperty, "DispatchRecieveText");
			butDispatch.SetBinding(Button.CommandProperty, "DispatchCommand");
			Button butNew = new Button { Text = "New" };
			butNew.SetBinding(Button.CommandProperty, "NewStockTransferCommand");
			Grid grdButtons = new Grid();
			grdButtons.Children.Add(butLocation, 0, 0);
			grdButtons.Children.Add(butDispatch, 1, 0);
			grdButtons.Children.Add(butNew, 2, 0);

			Label lblTotals = new Label { Style = (Style)FindStaticResource("LabelBoldStyle") };
			lblTotals.SetBinding(Label.TextProperty, new MultiBinding
			{
				Bindings = { new Binding("TotalCarton"), new Binding("TotalWeight") },
				StringFormat = "Cartons: {0}   Weight: {1:F3}"
			});

			lvStockTransfers = new SfListView { ItemTemplate = CreateStockTransferItemTemplate(), VerticalOptions = LayoutOptions.FillAndExpand };
			lvStockTransfers.SetBinding(SfListView.ItemsSourceProperty, "StockTransferList");
			lvStockTransfersMM = new SfListView();

			// Destinations popup
			ListView lvLocations = new ListView { ItemTemplate = new DataTemplate(typeof(TextCell)) };
			lvLocations.ItemTemplate.SetBinding(TextCell.TextProperty, "StockTakeLocationDescription");
			lvLocations.SetBinding(ListView.ItemsSourceProperty, "PalletLocationList");
			lvLocations.SetBinding(ListView.SelectedItemProperty, "SelectedPalletLocation");
			Button butSelect = new Button { Text = "Select" };
			butSelect.SetBinding(Button.CommandProperty, "SelectPalletLocationCommand");
			StackLayout stlLocations = new StackLayout { Children = { lvLocations, butSelect } };
			stlLocations.SetBinding(VisualElement.IsVisibleProperty, "IsPopupPalletLocation");

			SfPopupLayout popup = new SfPopupLayout { StaysOpen = true };
			popup.SetBinding(SfPopupLayout.IsOpenProperty, "IsPopup");
			popup.PopupView = new PopupView { ShowFooter = false, ContentTemplate = new DataTemplate(() => stlLocations) };
			popup.PopupView.SetBinding(PopupView.HeaderTitleProperty, "PopupTitle");
			popup.Content = new StackLayout { Children = { grdButtons, lblTotals, lvStockTransfers } };

			Grid grdRoot = new Grid();
			grdRoot.Children.Add(popup);
			grdRoot.Children.Add(new Controls.Loading());
			Content = grdRoot;
		}
	}
}
