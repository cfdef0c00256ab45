/*
 * Builds the header row for the batch details list as a data template: a padded grid with three
 * equal-width columns labelled Date, Size and Weight. Each time the template is used, it builds
 * the grid and labels through the helper methods. Colours and label styles are looked up on the
 * page first and then on the application.
 */
using Valtatia.Licensing;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class BuildBatchPage : BaseScannerPage
    {
        private DataTemplate CreateBatchDetailsHeaderTemplate()
        {
            // The factory lambda runs once per template use, so each header gets its own new grid
            // and labels.
            return new DataTemplate(() =>
            {
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };

                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Three star columns split the width equally, matching label columns 0 to 2.
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                headerGrid.Children.Add(CreateHeaderLabel("Date", 0));
                headerGrid.Children.Add(CreateHeaderLabel("Size", 1));
                headerGrid.Children.Add(CreateHeaderLabel("Weight", 2));

                return headerGrid;
            });
        }

        private Label CreateHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)FindPageResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // Only the column is set; the row stays at its default, 0, the single auto-height row.
            Grid.SetColumn(label, column);
            return label;
        }

        private object FindPageResource(string key)
        {
            // Page resources win over application resources, so the page can override a shared
            // key.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            // A key missing from both dictionaries is not caught here, and the caller's cast needs
            // a value of the right type.
            return Application.Current.Resources[key];
        }
    }
}
