/*
 * Builds the per-row data template for the stocktake list in code and resolves the named styles it
 * uses. Each row is a grid whose labels bind to ProductCode, Qty and ProductDescription on the
 * row's binding context. FindStyle looks in the page's own resources first and then in the
 * application's.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.Buttons;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StocktakePage : BaseScannerPage
    {
        // Row layout for one counted product: divider, code and quantity, description.
        private DataTemplate CreateStocktakeItemTemplate()
        {
            // The factory runs once for each row the list creates, so every row gets its own grid
            // and labels.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Row heights are a 2-unit divider, a fixed 30-unit line for code and quantity,
                // and an auto row that grows with the description.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(30) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // The quantity column is fixed at 80 units, and the star column gives the product
                // code all remaining width.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(80) });

                var divider = new Label { Style = FindStyle("LabelDividerStyle") };
                Grid.SetRow(divider, 0);
                Grid.SetColumnSpan(divider, 2);
                grid.Children.Add(divider);

                var productCode = new Label
                {
                    Style = FindStyle("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                // Binding paths are plain strings, so renaming the item property leaves the label
                // blank without a compile error.
                productCode.SetBinding(Label.TextProperty, "ProductCode");
                Grid.SetRow(productCode, 1);
                Grid.SetColumn(productCode, 0);
                grid.Children.Add(productCode);

                var qty = new Label
                {
                    TextColor = Color.Red,
                    VerticalTextAlignment = TextAlignment.Center
                };
                qty.SetBinding(Label.TextProperty, "Qty");
                Grid.SetRow(qty, 1);
                Grid.SetColumn(qty, 1);
                grid.Children.Add(qty);

                var productDescription = new Label
                {
                    VerticalOptions = LayoutOptions.FillAndExpand
                };
                productDescription.SetBinding(Label.TextProperty, "ProductDescription");
                Grid.SetRow(productDescription, 2);
                Grid.SetColumnSpan(productDescription, 2);
                grid.Children.Add(productDescription);

                return grid;
            });
        }

        private Style FindStyle(string key)
        {
            object value;
            // A page entry with this key wins even if it is not a Style, in which case null is
            // returned without checking application resources.
            if (Resources != null && Resources.TryGetValue(key, out value))
                return value as Style;
            if (Application.Current != null && Application.Current.Resources != null
                && Application.Current.Resources.TryGetValue(key, out value))
                return value as Style;
            // With null, the label keeps its default styling.
            return null;
        }
    }
}
