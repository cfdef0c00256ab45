/*
 * Builds a row template: a red area with a centered delete icon, shown only for items whose
 * IsDeleteProductBarcode is true, whose tap runs DeleteCommand from productBarcodeList's binding
 * context.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Modals;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms;
using Xamarin.Essentials;
using ZXing;
using Valtatia.Xamarin.HardwareBarcode;
using Syncfusion.SfDataGrid.XForms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SupplierBarcodeAssociationPage : BaseScannerPage
    {
		private DataTemplate CreateDeleteBarcodeTemplate()
		{
			// The factory runs once per generated row, so each row gets its own grid, recognizer
			// and bindings.
			return new DataTemplate(() =>
			{
				var container = new Grid();
				container.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

				var deleteArea = new Grid
				{
					BackgroundColor = Color.FromRgb(220, 89, 95),
					HorizontalOptions = LayoutOptions.Fill,
					VerticalOptions = LayoutOptions.Fill
				};
				Grid.SetColumn(deleteArea, 0);
				deleteArea.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsDeleteProductBarcode"));

				var deleteTap = new TapGestureRecognizer();
				// With productBarcodeList as the source, the path reaches the list's context
				// instead of the row item.
				deleteTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.DeleteCommand", source: productBarcodeList));
				// Path "." with an explicit source passes the productBarcodeList object itself,
				// not the row item.
				deleteTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: productBarcodeList));
				deleteArea.GestureRecognizers.Add(deleteTap);

				var iconHolder = new Grid
				{
					VerticalOptions = LayoutOptions.Center,
					HorizontalOptions = LayoutOptions.Center
				};

				var deleteIcon = new Image
				{
					HeightRequest = 35,
					WidthRequest = 35,
					BackgroundColor = Color.Transparent,
					Source = "Delete.png"
				};
				Grid.SetColumn(deleteIcon, 0);
				Grid.SetRow(deleteIcon, 0);

				iconHolder.Children.Add(deleteIcon);
				deleteArea.Children.Add(iconHolder);
				container.Children.Add(deleteArea);
				return container;
			});
		}
	}
}
