/*
 * Builds in code the row template for the page's item list, along with a helper that finds the
 * styles and converter the template needs. CreateItemTemplate returns a DataTemplate whose factory
 * builds a three-column grid. Code, quantity and weight sit on a fixed 30-unit first row, and the
 * description spans all columns below. LookupStaticResource runs inside the factory, so resources
 * are looked up each time a row is created.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SubOpPage : BaseScannerPage
    {
        private DataTemplate CreateItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Path "." hands the whole item to the converter, with lvItems as the parameter,
                // so the background can depend on the list and not only on one item property.
                grid.SetBinding(VisualElement.BackgroundColorProperty,
                    new Binding(".",
                        converter: (IValueConverter)LookupStaticResource("indexToColorConverter"),
                        converterParameter: lvItems));

                grid.RowDefinitions.Add(new RowDefinition { Height = 30 });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // The star column takes whatever width is left after the fixed 70 and 100 columns.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = 70 });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = 100 });

                var codeLabel = new Label
                {
                    Style = (Style)LookupStaticResource("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                codeLabel.SetBinding(Label.TextProperty, new Binding("ProductCode"));
                Grid.SetRow(codeLabel, 0);
                Grid.SetColumn(codeLabel, 0);
                grid.Children.Add(codeLabel);

                var descriptionLabel = new Label
                {
                    VerticalOptions = LayoutOptions.FillAndExpand
                };
                descriptionLabel.SetBinding(Label.TextProperty, new Binding("ProductDescription"));
                Grid.SetRow(descriptionLabel, 1);
                Grid.SetColumnSpan(descriptionLabel, 3);
                grid.Children.Add(descriptionLabel);

                var qtyLabel = new Label
                {
                    TextColor = Color.Red,
                    VerticalTextAlignment = TextAlignment.Center
                };
                qtyLabel.SetBinding(Label.TextProperty, new Binding("Qty"));
                Grid.SetRow(qtyLabel, 0);
                Grid.SetColumn(qtyLabel, 1);
                grid.Children.Add(qtyLabel);

                var weightLabel = new Label
                {
                    TextColor = Color.Red,
                    VerticalTextAlignment = TextAlignment.Center
                };
                // F3 always shows three decimals, for example 2.5 becomes 2.500, with the
                // separator following the current culture.
                weightLabel.SetBinding(Label.TextProperty, new Binding("Weight", stringFormat: "{0:F3}"));
                Grid.SetRow(weightLabel, 0);
                Grid.SetColumn(weightLabel, 2);
                grid.Children.Add(weightLabel);

                return grid;
            });
        }

        /// <summary>
        /// The page's own resources win over the application's when a key exists in both. If
        /// neither has the key, the callers' casts give a null style or converter rather than
        /// throwing.
        /// </summary>
        private object LookupStaticResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            if (Application.Current != null && Application.Current.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;
            return null;
        }
    }
}
