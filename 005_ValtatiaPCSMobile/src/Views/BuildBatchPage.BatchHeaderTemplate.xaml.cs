/*
 * Builds the header row for the batch list as a data template that creates a fresh four-column
 * grid with one bold label per column, taking its colour and label style from the page's resources
 * or else the application's.
 */
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class BuildBatchPage : BaseScannerPage
    {
        private DataTemplate CreateBatchHeaderTemplate()
        {
            // The factory runs each time the template is instantiated, so each header gets its own
            // grid and labels.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };

                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Four equal star columns split the width evenly, one for each column index 0 to 3
                // used below.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                AddHeaderLabel(grid, "ID", 0);
                AddHeaderLabel(grid, "Desc", 1);
                AddHeaderLabel(grid, "Specie", 2);
                AddHeaderLabel(grid, "Batch No", 3);

                return grid;
            });
        }

        private void AddHeaderLabel(Grid grid, string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)FindStaticResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // The row is left at its default of 0, the grid's single auto-height row.
            Grid.SetColumn(label, column);
            grid.Children.Add(label);
        }

        private object FindStaticResource(string key)
        {
            // A key found on the page wins; otherwise the application dictionary is read directly.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }

            return Application.Current.Resources[key];
        }
    }
}
