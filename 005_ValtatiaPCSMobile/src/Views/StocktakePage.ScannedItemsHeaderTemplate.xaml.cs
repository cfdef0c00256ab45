/*
 * Builds the header row for the scanned-items list in code: a two-column grid with the bound
 * scanned-product count on the left and a fixed "Qty" heading on the right, with colors and styles
 * looked up first in the page's resources and then in the application's.
 */
using Valtatia.PCS.Mobile.Modals;
using FreshMvvm;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StocktakePage : BaseScannerPage
    {
        private DataTemplate CreateScannedItemsHeaderTemplate()
        {
            // The factory runs each time the template is instantiated, so every header gets its
            // own new grid and labels.
            return new DataTemplate(() =>
            {
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                    Padding = new Thickness(10, 0, 5, 10)
                };
                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // The star column takes whatever width is left after this fixed 80-unit column for
                // the quantity heading.
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(80) });

                var itemCountLabel = new Label
                {
                    Style = (Style)FindPageResource("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                // Binds to the header's binding context, so a TotalScannedProduct of 3 displays as
                // "Item (3)".
                itemCountLabel.SetBinding(Label.TextProperty, new Binding("TotalScannedProduct", stringFormat: "Item ({0})"));
                Grid.SetColumn(itemCountLabel, 0);
                headerGrid.Children.Add(itemCountLabel);

                var qtyLabel = new Label
                {
                    Text = "Qty",
                    Style = (Style)FindPageResource("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(qtyLabel, 1);
                headerGrid.Children.Add(qtyLabel);

                return headerGrid;
            });
        }

        private object FindPageResource(string key)
        {
            // A key in the page's own resources takes precedence over the same key at application
            // level.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }

            // If the key is in neither dictionary, this indexer throws instead of returning null.
            return Application.Current.Resources[key];
        }
    }
}
