/*
 * Builds the header row for the validated-deliveries list: a padded three-column grid whose first
 * cell shows the live order count and whose other two cells are fixed captions for picked and
 * validated quantities.
 */
using Valtatia.PCS.Mobile.Helpers;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public partial class OrderDeliveryValidatePage : BaseScannerPage
	{
		private static object CreateDeliveryValidatedHeader()
		{
			Grid headerGrid = new Grid
			{
				Padding = new Thickness(5.0, 5.0, 5.0, 5.0)
			};
			// A dynamic resource follows later changes to the resource dictionary.
			headerGrid.SetDynamicResource(VisualElement.BackgroundColorProperty, "GridHeaderColor");
			headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
			// Three equal star columns split the width into thirds.
			headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
			headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
			headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

			Label orderCountLabel = new Label();
			// The binding has no explicit source, so it resolves against the BindingContext the
			// grid inherits; a list of 4 items shows "Order (4)".
			orderCountLabel.SetBinding(Label.TextProperty, new Binding("DeliveryValidatedList.Count", stringFormat: "Order ({0})"));
			orderCountLabel.SetDynamicResource(VisualElement.StyleProperty, "LabelBoldStyle");
			Grid.SetColumn(orderCountLabel, 0);
			headerGrid.Children.Add(orderCountLabel);

			Label pickedQtyLabel = new Label
			{
				Text = "Picked Qty"
			};
			pickedQtyLabel.SetDynamicResource(VisualElement.StyleProperty, "LabelBoldStyle");
			Grid.SetColumn(pickedQtyLabel, 1);
			headerGrid.Children.Add(pickedQtyLabel);

			Label validatedQtyLabel = new Label
			{
				Text = "Validated Qty"
			};
			validatedQtyLabel.SetDynamicResource(VisualElement.StyleProperty, "LabelBoldStyle");
			Grid.SetColumn(validatedQtyLabel, 2);
			headerGrid.Children.Add(validatedQtyLabel);

			return headerGrid;
		}
    }
}
