/*
 * Builds a four-column header row (Serial, Time, Qty, Wgt) for a serial list as a Xamarin.Forms
 * data template. Each label is placed by its column index, and colours and styles are looked up by
 * key, first in the page's resources and then in the application's.
 */
namespace Valtatia.PCS.Mobile.Views
{
    using global::Xamarin.Forms;

    public partial class StockTransferPage : BaseStockTransferPage
    {
        /// <summary>
        /// Every read creates a new template, and the template runs the loader each time it is
        /// instantiated, so each header gets its own fresh view tree.
        /// </summary>
        private DataTemplate SerialHeaderTemplate => new DataTemplate(LoadSerialHeaderTemplate);

        private object LoadSerialHeaderTemplate()
        {
            // The key must resolve, since a null lookup result cannot be unboxed to Color. The two
            // star columns split what remains after padding and the two 50-unit columns: at 300
            // wide, 300-10-100 leaves 190, so 95 each.
            Grid headerGrid = new Grid
            {
                BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                Padding = new Thickness(5.0, 0.0, 5.0, 10.0),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) },
                    new ColumnDefinition { Width = new GridLength(50) },
                    new ColumnDefinition { Width = new GridLength(50) }
                }
            };

            headerGrid.Children.Add(CreateSerialHeaderLabel("Serial", 0));
            headerGrid.Children.Add(CreateSerialHeaderLabel("Time", 1));
            headerGrid.Children.Add(CreateSerialHeaderLabel("Qty", 2));
            headerGrid.Children.Add(CreateSerialHeaderLabel("Wgt", 3));

            // The header is wrapped in an outer grid that sits at the top.
            Grid rootGrid = new Grid
            {
                VerticalOptions = LayoutOptions.StartAndExpand
            };
            rootGrid.Children.Add(headerGrid);
            return rootGrid;
        }

        private Label CreateSerialHeaderLabel(string text, int column)
        {
            Label label = new Label
            {
                Text = text,
                Style = (Style)FindPageResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            Grid.SetColumn(label, column);
            return label;
        }

        private object FindPageResource(string key)
        {
            object value;
            // Page resources take precedence over application resources, and a key found in
            // neither yields null.
            if (Resources != null && Resources.TryGetValue(key, out value))
            {
                return value;
            }
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
            {
                return value;
            }
            return null;
        }
    }
}
