/*
 * Builds, in code, the header and row templates for a two-column skip bin list. Styling comes from
 * resources looked up first on the page and then on the application. The header shows fixed bold
 * column titles. Each row binds its labels to SkipBinNo and SkipBinDescription on the bound item.
 * Each DataTemplate runs its lambda for every view it creates, so resources are resolved then, not
 * when the template is built.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        /// <summary>
        /// Returns null when neither dictionary has the key, so callers test with is/as and fall
        /// back to defaults rather than failing.
        /// </summary>
        private object FindStaticResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            // Application resources are consulted only when the page lookup misses, so a page
            // entry overrides an app-wide one with the same key.
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;
            return null;
        }

        private DataTemplate CreateSkipBinHeaderTemplate()
        {
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10)
                };
                // A missing resource, or one that is not a Color, leaves the grid's default
                // background.
                if (FindStaticResource("GridHeaderColor") is Color headerColor)
                    grid.BackgroundColor = headerColor;
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                // A null style leaves both labels with default styling.
                var boldStyle = FindStaticResource("LabelBoldStyle") as Style;

                var idLabel = new Label
                {
                    Text = "Skip Bin ID",
                    Style = boldStyle,
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(idLabel, 0);
                grid.Children.Add(idLabel);

                var descriptionLabel = new Label
                {
                    Text = "Description",
                    Style = boldStyle,
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(descriptionLabel, 1);
                grid.Children.Add(descriptionLabel);

                return grid;
            });
        }

        private DataTemplate CreateSkipBinItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // The first row is fixed at 25 units, and both labels sit in it, split equally by
                // the two star columns.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var numberLabel = new Label
                {
                    VerticalTextAlignment = TextAlignment.Center
                };
                // The path is resolved against the row's BindingContext, so each row shows its own
                // item's values.
                numberLabel.SetBinding(Label.TextProperty, "SkipBinNo");
                Grid.SetRow(numberLabel, 0);
                Grid.SetColumn(numberLabel, 0);
                grid.Children.Add(numberLabel);

                var descriptionLabel = new Label
                {
                    VerticalTextAlignment = TextAlignment.Center,
                    VerticalOptions = LayoutOptions.FillAndExpand
                };
                descriptionLabel.SetBinding(Label.TextProperty, "SkipBinDescription");
                Grid.SetRow(descriptionLabel, 0);
                Grid.SetColumn(descriptionLabel, 1);
                grid.Children.Add(descriptionLabel);

                return grid;
            });
        }
    }
}
