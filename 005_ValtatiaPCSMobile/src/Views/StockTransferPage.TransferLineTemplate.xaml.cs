/*
 * Builds the visual tree for one stock transfer line as plain Xamarin.Forms grids. A top row shows
 * transaction, quantity and weight side by side, and a row beneath it shows the product
 * description. Every label binds by property name against the BindingContext each item passes
 * down.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views {

    public partial class StockTransferPage : BaseStockTransferPage {

        /// <summary>
        /// Each call returns a new tree, so items never share controls; the signature matches the
        /// Func&lt;object&gt; a DataTemplate accepts.
        /// </summary>
        private static object LoadDataTemplate() {
            // Fixed widths of 50 and 80 leave the rest to the transaction column: with 350 units
            // of content width, it gets 350 - 130 = 220.
            var headerGrid = new Grid() {
                RowDefinitions = { new RowDefinition() { Height = GridLength.Auto } },
                ColumnDefinitions = {
                    new ColumnDefinition() { Width = GridLength.Star },
                    new ColumnDefinition() { Width = new GridLength(50) },
                    new ColumnDefinition() { Width = new GridLength(80) }
                }
            };
            // These attached values take effect once the grid is added to contentGrid, putting it
            // in row 0.
            Grid.SetRow(headerGrid, 0);
            Grid.SetColumn(headerGrid, 0);

            var transactionLabel = new Label() { VerticalTextAlignment = TextAlignment.Center };
            // A path naming no property on the item shows an empty label rather than throwing.
            transactionLabel.SetBinding(Label.TextProperty, "TransactionID");
            Grid.SetRow(transactionLabel, 0);
            Grid.SetColumn(transactionLabel, 0);
            headerGrid.Children.Add(transactionLabel);

            var quantityLabel = new Label() { VerticalTextAlignment = TextAlignment.Center };
            quantityLabel.SetBinding(Label.TextProperty, "StockTransferQuantity");
            Grid.SetRow(quantityLabel, 0);
            Grid.SetColumn(quantityLabel, 1);
            headerGrid.Children.Add(quantityLabel);

            var weightLabel = new Label() { VerticalTextAlignment = TextAlignment.Center };
            weightLabel.SetBinding(Label.TextProperty, "StockTransferWeight");
            Grid.SetRow(weightLabel, 0);
            Grid.SetColumn(weightLabel, 2);
            headerGrid.Children.Add(weightLabel);

            var descriptionGrid = new Grid() {
                RowDefinitions = { new RowDefinition() { Height = GridLength.Auto } },
                ColumnDefinitions = { new ColumnDefinition() { Width = GridLength.Star } }
            };
            // Row 1 of contentGrid has Auto height, so a long description makes the item taller.
            Grid.SetRow(descriptionGrid, 1);
            Grid.SetColumn(descriptionGrid, 0);

            var descriptionLabel = new Label() { VerticalTextAlignment = TextAlignment.Center };
            descriptionLabel.SetBinding(Label.TextProperty, "ProductDescription");
            Grid.SetRow(descriptionLabel, 0);
            Grid.SetColumn(descriptionLabel, 0);
            descriptionGrid.Children.Add(descriptionLabel);

            // Row 0 is fixed at 25 units, so header labels taller than that are cut off.
            var contentGrid = new Grid() {
                Padding = new Thickness(5.0, 0.0, 5.0, 10.0),
                RowSpacing = 1.0,
                RowDefinitions = {
                    new RowDefinition() { Height = new GridLength(25) },
                    new RowDefinition() { Height = GridLength.Auto }
                },
                ColumnDefinitions = { new ColumnDefinition() { Width = GridLength.Star } }
            };
            // Placement comes from the row values set earlier, not from the order of adding.
            contentGrid.Children.Add(headerGrid);
            contentGrid.Children.Add(descriptionGrid);

            // The outer grid has no rows or columns and serves only as the returned root.
            var itemGrid = new Grid();
            itemGrid.Children.Add(contentGrid);
            return itemGrid;
        }
    }
}
