/*
 * Builds the header row shown above a sales-order list as a data template. The header is a
 * three-column grid labelled order, quantity and date. Colour and label style are looked up by
 * key, first in the page's own resources and then in the application's resources.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        private DataTemplate CreateSalesOrderHeaderTemplate()
        {
            // The factory runs each time the template is instantiated, so every header gets its
            // own grid and labels.
            return new DataTemplate(() =>
            {
                Grid header = new Grid
                {
                    BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };
                header.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                header.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // Qty and Date get fixed widths of 40 and 100, and the star column gives the order
                // label whatever width remains.
                header.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(40) });
                header.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });

                header.Children.Add(CreateHeaderLabel("Sales Order", 0));
                header.Children.Add(CreateHeaderLabel("Qty", 1));
                header.Children.Add(CreateHeaderLabel("Date", 2));

                return header;
            });
        }

        private Label CreateHeaderLabel(string text, int column)
        {
            Label label = new Label
            {
                Text = text,
                Style = (Style)FindStaticResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // The caller supplies the column index, which must match the grid's 0 to 2 column
            // definitions.
            Grid.SetColumn(label, column);
            return label;
        }

        private object FindStaticResource(string key)
        {
            // A key found in the page resources wins; only on a miss is the application-wide
            // dictionary consulted.
            if (Resources != null && Resources.TryGetValue(key, out object value))
            {
                return value;
            }
            return Application.Current.Resources[key];
        }
    }
}
