/*
 * Builds the header row for a serial list as a data template; each use creates a three-column grid
 * of bold labels, with colour and label style looked up by key in the page's resources, then the
 * application's.
 */
using Valtatia.AndroidUpdate;
using Valtatia.PCS.Mobile.Custom_Classes;
using Plugin.SimpleAudioPlayer;
using Syncfusion.GridCommon.ScrollAxis;
using Syncfusion.SfDataGrid;
using Syncfusion.XForms.ComboBox;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
	public partial class StockTransferPage : BaseStockTransferPage
	{
		private DataTemplate CreateSerialHeaderTemplate()
		{
			// The factory runs each time the template is instantiated, so every header gets its
			// own grid and labels.
			return new DataTemplate(() =>
			{
				var headerGrid = new Grid
				{
					BackgroundColor = (Color)FindHeaderResource("GridHeaderColor"),
					Padding = new Thickness(5, 0, 5, 10)
				};
				headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
				// Serial takes whatever width remains after the fixed 50-unit Qty and 80-unit Wgt
				// columns.
				headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
				headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(50) });
				headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(80) });

				headerGrid.Children.Add(CreateHeaderLabel("Serial"), 0, 0);
				headerGrid.Children.Add(CreateHeaderLabel("Qty"), 1, 0);
				headerGrid.Children.Add(CreateHeaderLabel("Wgt"), 2, 0);

				var container = new Grid();
				container.Children.Add(headerGrid);
				return container;
			});
		}

		private Label CreateHeaderLabel(string text)
		{
			return new Label
			{
				Text = text,
				Style = (Style)FindHeaderResource("LabelBoldStyle"),
				VerticalTextAlignment = TextAlignment.Center
			};
		}

		private object FindHeaderResource(string key)
		{
			// Page resources win over application resources for the same key; null if neither has
			// it.
			if (Resources != null && Resources.TryGetValue(key, out object value))
				return value;
			if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
				return value;
			return null;
		}
	}

}
