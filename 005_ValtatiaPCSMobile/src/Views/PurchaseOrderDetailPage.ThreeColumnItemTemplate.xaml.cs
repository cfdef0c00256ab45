/*
 * Builds the item view for the purchase order's detail list in code. Each item is a thin divider,
 * a row of three equal columns for ordered quantity, item type and received quantity, and a row
 * with product code and description beneath. Every label binds its text to one property of the
 * bound item and its colour to RowColour, so one value colours the whole item.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Syncfusion.XForms.TabView;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        private DataTemplate CreateOrderDetailItemTemplate()
        {
            // The factory lambda runs whenever the list needs a new item view, so each item gets
            // its own fresh tree of grids and labels.
            return new DataTemplate(() =>
            {
                // Each label sits in row 0 of its own sub-grid, so only the column sets its place.
                // The format applies when the text is bound: 12.6 shows as "13" with "{0:F0}" and
                // as "12.6" with "{0:F1}".
                Label CreateRowLabel(string path, string stringFormat, int column)
                {
                    var label = new Label { VerticalTextAlignment = TextAlignment.Start };
                    label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
                    label.SetBinding(Label.TextColorProperty, new Binding("RowColour"));
                    Grid.SetRow(label, 0);
                    Grid.SetColumn(label, column);
                    return label;
                }

                var itemGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Rows are a 2-unit divider, a fixed 25-unit quantity row, and an auto-sized
                // product row that can grow with a long description.
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var divider = new Label();
                // A dynamic resource, so the divider picks up the style even if it is replaced
                // after the view is built.
                divider.SetDynamicResource(VisualElement.StyleProperty, "LabelDividerStyle");
                Grid.SetRow(divider, 0);
                Grid.SetColumn(divider, 0);
                itemGrid.Children.Add(divider);

                var quantityGrid = new Grid();
                Grid.SetRow(quantityGrid, 1);
                Grid.SetColumn(quantityGrid, 0);
                quantityGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                quantityGrid.Children.Add(CreateRowLabel("OrderDetailQty", "{0:F0}", 0));
                quantityGrid.Children.Add(CreateRowLabel("OrderDetailItemType", null, 1));
                quantityGrid.Children.Add(CreateRowLabel("OrderDetailQtyReceived", "{0:F1}", 2));
                itemGrid.Children.Add(quantityGrid);

                var productGrid = new Grid();
                Grid.SetRow(productGrid, 2);
                Grid.SetColumn(productGrid, 0);
                productGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The fixed 90-unit code column lines descriptions up at the same offset in every
                // item.
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                productGrid.Children.Add(CreateRowLabel("ProductCode", null, 0));
                productGrid.Children.Add(CreateRowLabel("ProductDescription", null, 1));
                itemGrid.Children.Add(productGrid);

                var rootGrid = new Grid();
                rootGrid.Children.Add(itemGrid);
                return rootGrid;
            });
        }
    }
}
