/*
 * Builds the per-item layout for a list of stock transfer records as a Xamarin.Forms DataTemplate
 * made in code. The template's factory creates a new set of controls for each item: a divider, a
 * header row and a product row. Each label binds to a property of the item it gets as its binding
 * context. Styles are looked up by key through FindStaticStyle, which searches the page's
 * resources before the application's.
 */
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.SfDataGrid;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.Barcoding;
using Plugin.SimpleAudioPlayer;
using Syncfusion.Data;
using Valtatia.PCS.Mobile.Controls;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        /// <summary>
        /// Returns a template, not a view. The list that uses it calls the lambda each time it
        /// needs a new cell, so no control is shared between items.
        /// </summary>
        private DataTemplate CreateStockTransferItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var itemGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // The divider row is 2 units high and the header row a fixed 25 units. The product
                // row sizes itself to fit its content.
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                // If the key is not found, FindStaticStyle returns null and the divider is left
                // without a style from this lookup.
                var divider = new Label { Style = FindStaticStyle("LabelDividerStyle") };
                Grid.SetRow(divider, 0);
                itemGrid.Children.Add(divider);

                var headerGrid = new Grid();
                Grid.SetRow(headerGrid, 1);
                Grid.SetColumn(headerGrid, 0);
                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The three equal star columns give each header field a third of the width, so at
                // 300 units wide each gets 100.
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                var transactionLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                transactionLabel.SetBinding(Label.TextProperty, new Binding("TransactionID"));
                Grid.SetRow(transactionLabel, 0);
                Grid.SetColumn(transactionLabel, 0);
                headerGrid.Children.Add(transactionLabel);

                var timeLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                // The format keeps only the 24-hour hour and minute, so a transfer at 14:05:33
                // shows as 14:05 and its date part is not shown.
                timeLabel.SetBinding(Label.TextProperty, new Binding("StockTransferDate", stringFormat: "{0:HH:mm}"));
                Grid.SetRow(timeLabel, 0);
                Grid.SetColumn(timeLabel, 1);
                headerGrid.Children.Add(timeLabel);

                var quantityLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                quantityLabel.SetBinding(Label.TextProperty, new Binding("StockTransferQuantity"));
                Grid.SetRow(quantityLabel, 0);
                Grid.SetColumn(quantityLabel, 2);
                headerGrid.Children.Add(quantityLabel);

                itemGrid.Children.Add(headerGrid);

                var productGrid = new Grid();
                Grid.SetRow(productGrid, 2);
                Grid.SetColumn(productGrid, 0);
                productGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The code column is fixed at 100 units, and the description takes whatever width
                // remains.
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                var productCodeLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                productCodeLabel.SetBinding(Label.TextProperty, new Binding("ProductCode"));
                Grid.SetRow(productCodeLabel, 0);
                Grid.SetColumn(productCodeLabel, 0);
                productGrid.Children.Add(productCodeLabel);

                var productDescriptionLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                productDescriptionLabel.SetBinding(Label.TextProperty, new Binding("ProductDescription"));
                Grid.SetRow(productDescriptionLabel, 0);
                Grid.SetColumn(productDescriptionLabel, 1);
                productGrid.Children.Add(productDescriptionLabel);

                itemGrid.Children.Add(productGrid);

                // The item grid is wrapped in an outer grid, which becomes the root view the
                // template returns.
                var rootGrid = new Grid();
                rootGrid.Children.Add(itemGrid);
                return rootGrid;
            });
        }

        private Style FindStaticStyle(string key)
        {
            object value;
            // Page resources are checked first, so a key defined on this page wins over the same
            // key in the application's resources.
            if (Resources != null && Resources.TryGetValue(key, out value))
                return value as Style;
            if (Application.Current != null && Application.Current.Resources != null
                && Application.Current.Resources.TryGetValue(key, out value))
                return value as Style;
            // Reached when neither dictionary holds the key. A value found under the key that is
            // not a Style also gives null, through the as casts above.
            return null;
        }
    }

}
