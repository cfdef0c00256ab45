/*
 * Builds in code the data template for one stock transfer list item and resolves the style it
 * needs by key. Each item shows a thin divider row, then a header row with transfer time, quantity
 * and sales order number in three equal columns, then a row with product code and description.
 * Every label binds by property path to whatever object the list assigns to the cell.
 * FindStaticResource looks in the page's resources before the application's.
 */
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.XForms.Buttons;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        /// <summary>
        /// The factory lambda runs each time the list creates a cell, so every item gets its own
        /// new tree of views rather than sharing instances.
        /// </summary>
        private DataTemplate CreateStockTransferItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var rootGrid = new Grid();

                var itemGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Row heights are 2 units for the divider, 25 for the header and Auto for the
                // product row, which grows with wrapped description text.
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                // If the style key is in neither dictionary, FindStaticResource returns null, the
                // cast passes the null through, and the divider keeps the default label style.
                var divider = new Label
                {
                    Style = (Style)FindStaticResource("LabelDividerStyle")
                };
                Grid.SetRow(divider, 0);
                itemGrid.Children.Add(divider);

                var headerGrid = new Grid();
                // The header sits in row 1 of the item grid, and its three star columns split the
                // width into equal thirds.
                Grid.SetRow(headerGrid, 1);
                Grid.SetColumn(headerGrid, 0);
                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var timeLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                // The format keeps only the 24-hour hour and minute, so a transfer at 2:05 PM
                // shows as "14:05" and the date part is dropped.
                timeLabel.SetBinding(Label.TextProperty, new Binding("StockTransferDate", stringFormat: "{0:HH:mm}"));
                Grid.SetRow(timeLabel, 0);
                Grid.SetColumn(timeLabel, 0);
                headerGrid.Children.Add(timeLabel);

                var quantityLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                quantityLabel.SetBinding(Label.TextProperty, new Binding("StockTransferQuantity"));
                Grid.SetRow(quantityLabel, 0);
                Grid.SetColumn(quantityLabel, 1);
                headerGrid.Children.Add(quantityLabel);

                var salesOrderLabel = new Label
                {
                    TextColor = Color.Red,
                    FontAttributes = FontAttributes.Bold,
                    VerticalTextAlignment = TextAlignment.Center
                };
                salesOrderLabel.SetBinding(Label.TextProperty, new Binding("SalesOrderNo"));
                Grid.SetRow(salesOrderLabel, 0);
                Grid.SetColumn(salesOrderLabel, 2);
                headerGrid.Children.Add(salesOrderLabel);

                itemGrid.Children.Add(headerGrid);

                var productGrid = new Grid();
                Grid.SetRow(productGrid, 2);
                Grid.SetColumn(productGrid, 0);
                productGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The code column is fixed at 100 units so codes line up across items, and the
                // star column gives the description the remaining width.
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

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

                rootGrid.Children.Add(itemGrid);
                return rootGrid;
            });
        }

        /// <summary>
        /// Page-level entries win over application entries with the same key; null is returned when
        /// neither has it, and the null-conditional allows for there being no current application.
        /// </summary>
        private object FindStaticResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;
            return null;
        }
    }
}
