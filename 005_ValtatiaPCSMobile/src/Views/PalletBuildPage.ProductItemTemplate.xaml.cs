/*
 * Builds the layout for one pallet item in code: a thin divider row, a three-column line of serial
 * number, code and expiry date, then a row pairing description with weight. Each text cell comes
 * from CreateItemLabel, which binds a Label's Text to a property path, so the layout holds no data
 * itself. Styles are found by key through FindStyle, which checks page resources before
 * application resources.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildPage : BasePalletBuildPage
    {
        private object LoadPalletItemTemplate()
        {
            var itemGrid = new Grid { Padding = new Thickness(5, 0, 5, 0) };
            // The 2-unit row holds the divider, the 25-unit row fixes the product line's height,
            // and the last row sizes to its content.
            itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
            itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
            itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            var divider = new Label { Style = FindStyle("LabelDividerStyle") };
            Grid.SetRow(divider, 0);
            Grid.SetColumn(divider, 0);
            itemGrid.Children.Add(divider);

            var productGrid = new Grid();
            Grid.SetRow(productGrid, 1);
            Grid.SetColumn(productGrid, 0);
            productGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            productGrid.Children.Add(CreateItemLabel("ProductSerialNo", null, 0));
            productGrid.Children.Add(CreateItemLabel("ProductCode", null, 1));
            // The format applies to the bound value, so a date shows as two-digit day and month
            // and a four-digit year.
            productGrid.Children.Add(CreateItemLabel("ProductExpiryDate", "{0:dd/MM/yyyy}", 2));
            itemGrid.Children.Add(productGrid);

            var detailGrid = new Grid();
            Grid.SetRow(detailGrid, 2);
            Grid.SetColumn(detailGrid, 0);
            detailGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // Description gets a fixed 210-unit column and weight takes the remaining width.
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(210) });
            detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            detailGrid.Children.Add(CreateItemLabel("ProductDescription", null, 0));
            // Three decimals are always shown, so a weight of 12.5 renders as "12.500 kg".
            detailGrid.Children.Add(CreateItemLabel("ProductWeight", "{0:F3} kg", 1));
            itemGrid.Children.Add(detailGrid);

            return itemGrid;
        }

        private Label CreateItemLabel(string path, string stringFormat, int column)
        {
            var label = new Label
            {
                Style = FindStyle("ListItemTwoLines"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // The binding has no explicit source, so the path resolves against the BindingContext
            // the label inherits; a null format shows the value's plain string.
            label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
            Grid.SetRow(label, 0);
            Grid.SetColumn(label, column);
            return label;
        }

        private Style FindStyle(string key)
        {
            // A page resource wins over an application resource with the same key, and a non-Style
            // value under that key returns null without falling through.
            if (Resources != null && Resources.TryGetValue(key, out var pageValue))
                return pageValue as Style;
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out var appValue))
                return appValue as Style;
            return null;
        }
    }
}
