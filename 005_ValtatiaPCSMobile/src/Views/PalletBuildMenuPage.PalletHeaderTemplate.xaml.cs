/*
 * Builds the header row for a pallet list in code rather than XAML: a single-row grid of three
 * equal-width bold labels reading Pallet ID, Location and Note. The template factory calls the
 * label helper once per column, and both look up their background colour and label style by
 * resource key.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildMenuPage : BasePalletBuildPage
    {
        private DataTemplate CreatePalletHeaderTemplate()
        {
            // The lambda runs each time the template is instantiated, so every header gets its own
            // grid and labels rather than sharing one instance.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                    Padding = new Thickness(5d, 5d, 5d, 5d)
                };
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Three star-sized columns split the width equally, a third each.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                grid.Children.Add(CreateHeaderLabel("Pallet ID", 0));
                grid.Children.Add(CreateHeaderLabel("Location", 1));
                grid.Children.Add(CreateHeaderLabel("Note", 2));

                return grid;
            });
        }

        private Label CreateHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)FindStaticResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // The index passed in (0, 1 or 2 here) places the label in one of the three defined
            // columns.
            Grid.SetColumn(label, column);
            return label;
        }
    }
}
