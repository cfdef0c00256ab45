/*
 * Builds in code the data template for one stock transfer list item. The template holds two copies
 * of the same layout, and the item's HideWeight value decides which one shows. Each copy is a
 * section grid with three rows: a divider row, a row of transfer details, and a row with product
 * code and description. Resources are looked up first in the page and then in the application.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        private DataTemplate CreateStockTransferItemTemplate()
        {
            // The factory runs once for each item view the list creates, so each item gets its own
            // controls and its own copy of both layouts.
            return new DataTemplate(() =>
            {
                var weightGrid = CreateSectionGrid(new GridLength(2), GridLength.Auto, GridLength.Auto);
                // This grid's visibility goes through the "notConvert" converter, while
                // noWeightGrid binds HideWeight directly, so the two are driven by the same value.
                weightGrid.SetBinding(VisualElement.IsVisibleProperty, "HideWeight", converter: (IValueConverter)FindTemplateResource("notConvert"));
                weightGrid.Children.Add(CreateDividerLabel(), 0, 0);
                // Grid.Children.Add takes the column first and then the row, so (0, 1) puts the
                // details in the second row.
                weightGrid.Children.Add(CreateTransferDetailGrid(true), 0, 1);
                weightGrid.Children.Add(CreateProductGrid(), 0, 2);

                // The detail row here has a fixed height of 25 instead of Auto.
                var noWeightGrid = CreateSectionGrid(new GridLength(2), new GridLength(25), GridLength.Auto);
                noWeightGrid.SetBinding(VisualElement.IsVisibleProperty, "HideWeight");
                noWeightGrid.Children.Add(CreateDividerLabel(), 0, 0);
                noWeightGrid.Children.Add(CreateTransferDetailGrid(false), 0, 1);
                noWeightGrid.Children.Add(CreateProductGrid(), 0, 2);

                // Both section grids sit in the same cell of the root and overlap, so only
                // visibility separates them.
                var root = new Grid();
                root.Children.Add(weightGrid);
                root.Children.Add(noWeightGrid);
                return root;
            });
        }

        /// <summary>
        /// Each height adds one row in order, so three heights give three rows over a single star
        /// column.
        /// </summary>
        private static Grid CreateSectionGrid(params GridLength[] rowHeights)
        {
            var grid = new Grid
            {
                Padding = new Thickness(5, 0, 5, 10),
                RowSpacing = 1
            };
            foreach (var height in rowHeights)
            {
                grid.RowDefinitions.Add(new RowDefinition { Height = height });
            }
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            return grid;
        }

        private Label CreateDividerLabel()
        {
            return new Label { Style = (Style)FindTemplateResource("LabelDividerStyle") };
        }

        private static Grid CreateTransferDetailGrid(bool includeWeight)
        {
            var grid = new Grid();
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // The columns share the width equally: fifths when the weight is included and quarters
            // when it isn't.
            int columnCount = includeWeight ? 5 : 4;
            for (int column = 0; column < columnCount; column++)
            {
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            }

            grid.Children.Add(CreateItemLabel("StocktakeLocation"), 0, 0);
            grid.Children.Add(CreateItemLabel("TransactionID"), 1, 0);
            // The date shows only as hours and minutes on a 24-hour clock, for example 14:05.
            grid.Children.Add(CreateItemLabel("StockTransferDate", "{0:HH:mm}"), 2, 0);
            grid.Children.Add(CreateItemLabel("StockTransferQuantity"), 3, 0);
            if (includeWeight)
            {
                grid.Children.Add(CreateItemLabel("StockTransferWeight"), 4, 0);
            }
            return grid;
        }

        private static Grid CreateProductGrid()
        {
            var grid = new Grid();
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // The code column is fixed at 100 units, and the description takes the rest.
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            grid.Children.Add(CreateItemLabel("ProductCode"), 0, 0);
            grid.Children.Add(CreateItemLabel("ProductDescription"), 1, 0);
            return grid;
        }

        private static Label CreateItemLabel(string path, string stringFormat = null)
        {
            var label = new Label
            {
                VerticalOptions = LayoutOptions.Start,
                HorizontalOptions = LayoutOptions.Start
            };
            // A null stringFormat shows the bound value without formatting.
            label.SetBinding(Label.TextProperty, path, stringFormat: stringFormat);
            return label;
        }

        private object FindTemplateResource(string key)
        {
            // Keys found in the page's own resources win over application-wide ones.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }
            return Application.Current.Resources[key];
        }
    }
}
