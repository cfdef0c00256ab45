/*
 * Builds the row template for order items as a code-made Xamarin.Forms DataTemplate. Each item
 * becomes a two-row grid: a top strip of five equal-width bound figures and, below it, the product
 * code beside its description. CreateOrderItemLabel makes every cell: one label, bound by property
 * path and placed in row 0 of its sub-grid.
 */
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class CreateOrderPage : BaseScannerPage
    {
        private static DataTemplate CreateOrderItemTemplate()
        {
            // The lambda runs once per templated item, so each item gets its own grids and labels
            // rather than sharing one view tree.
            return new DataTemplate(() =>
            {
                var itemGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Row 0 is fixed at 25 units for the figures; row 1 grows to fit the product text.
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var quantityGrid = new Grid();
                quantityGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Five star columns split the width evenly, one per label at columns 0 to 4.
                for (int column = 0; column < 5; column++)
                {
                    quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                }
                Grid.SetRow(quantityGrid, 0);
                Grid.SetColumn(quantityGrid, 0);
                quantityGrid.Children.Add(CreateOrderItemLabel("ItemUnitPrice", 0));
                quantityGrid.Children.Add(CreateOrderItemLabel("ItemQuantity", 1));
                quantityGrid.Children.Add(CreateOrderItemLabel("OrderItemQuantity", 2));
                // F3 gives the weight three decimals, so 2.5 shows as 2.500.
                quantityGrid.Children.Add(CreateOrderItemLabel("OrderItemWeight", 3, "{0:F3}"));
                quantityGrid.Children.Add(CreateOrderItemLabel("OrderItemType", 4));
                itemGrid.Children.Add(quantityGrid);

                var productGrid = new Grid();
                productGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The code column is fixed at 90 units; the description takes all remaining width.
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                Grid.SetRow(productGrid, 1);
                Grid.SetColumn(productGrid, 0);
                productGrid.Children.Add(CreateOrderItemLabel("ProductCode", 0));
                productGrid.Children.Add(CreateOrderItemLabel("ProductDescription", 1));
                itemGrid.Children.Add(productGrid);

                return itemGrid;
            });
        }

        /// <summary>
        /// The path binds against the item's binding context; a null format shows the value's plain
        /// text.
        /// </summary>
        private static Label CreateOrderItemLabel(string path, int column, string stringFormat = null)
        {
            var label = new Label { VerticalTextAlignment = TextAlignment.Center };
            label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
            Grid.SetRow(label, 0);
            Grid.SetColumn(label, column);
            return label;
        }
    }
}
