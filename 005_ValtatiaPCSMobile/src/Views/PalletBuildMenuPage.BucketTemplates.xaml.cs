/*
 * Builds, in code rather than XAML, the header and row templates for a two-column bucket list
 * showing an ID and a description. Colors and styles come from the page's resources, falling back
 * to the application's. Each template property returns a new DataTemplate on every read, and its
 * factory creates a fresh grid for each header or row.
 */
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Controls;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        /// <summary>
        /// Checks the page's own dictionary first, then the application-wide one; the fallback
        /// indexer throws if the key exists in neither.
        /// </summary>
        private object FindResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            return Application.Current.Resources[key];
        }

        /// <summary>
        /// Resources are resolved when the factory runs for each header, not when this property is
        /// read; the casts throw if a resource holds another type.
        /// </summary>
        private DataTemplate BucketHeaderTemplate => new DataTemplate(() =>
        {
            var grid = new Grid
            {
                BackgroundColor = (Color)FindResource("GridHeaderColor"),
                Padding = new Thickness(5, 0, 5, 10),
                RowDefinitions =
                {
                    new RowDefinition { Height = GridLength.Auto }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };

            var bucketIdLabel = new Label
            {
                Text = "Bucket ID",
                Style = (Style)FindResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // The columns match those in the item template, so header text lines up with the row
            // values.
            Grid.SetColumn(bucketIdLabel, 0);
            grid.Children.Add(bucketIdLabel);

            var descriptionLabel = new Label
            {
                Text = "Description",
                Style = (Style)FindResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            Grid.SetColumn(descriptionLabel, 1);
            grid.Children.Add(descriptionLabel);

            return grid;
        });

        /// <summary>
        /// Each row binds to the BucketNo and BucketDescription properties of its item's
        /// BindingContext.
        /// </summary>
        private DataTemplate BucketItemTemplate => new DataTemplate(() =>
        {
            var grid = new Grid
            {
                Padding = new Thickness(5, 0, 5, 10),
                RowSpacing = 1,
                RowDefinitions =
                {
                    new RowDefinition { Height = new GridLength(25) },
                    new RowDefinition { Height = GridLength.Auto }
                },
                ColumnDefinitions =
                {
                    new ColumnDefinition { Width = GridLength.Star },
                    new ColumnDefinition { Width = GridLength.Star }
                }
            };

            var bucketNoLabel = new Label
            {
                VerticalTextAlignment = TextAlignment.Center
            };
            // If an item lacks the bound property, the binding fails without throwing and the
            // label stays empty.
            bucketNoLabel.SetBinding(Label.TextProperty, new Binding("BucketNo"));
            Grid.SetRow(bucketNoLabel, 0);
            Grid.SetColumn(bucketNoLabel, 0);
            grid.Children.Add(bucketNoLabel);

            var bucketDescriptionLabel = new Label
            {
                VerticalTextAlignment = TextAlignment.Center,
                VerticalOptions = LayoutOptions.FillAndExpand
            };
            bucketDescriptionLabel.SetBinding(Label.TextProperty, new Binding("BucketDescription"));
            Grid.SetRow(bucketDescriptionLabel, 0);
            Grid.SetColumn(bucketDescriptionLabel, 1);
            grid.Children.Add(bucketDescriptionLabel);

            return grid;
        });
    }
}
