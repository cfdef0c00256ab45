/*
 * Builds the header row for a list of order lines as a DataTemplate whose factory makes a new
 * one-row, five-column grid of bold labels each time it runs. Colours and styles are looked up
 * first in the page's resources and then in the application's.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Helpers;
using Syncfusion.SfAutoComplete.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        private DataTemplate CreateLineHeaderTemplate()
        {
            // The Func overload calls CreateLineHeader each time the template is used, so no grid
            // is shared between headers.
            return new DataTemplate(CreateLineHeader);
        }

        private object CreateLineHeader()
        {
            var grid = new Grid
            {
                BackgroundColor = (Color)GetResource("GridHeaderColor"),
                Padding = new Thickness(5, 0, 5, 10)
            };

            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // There are five equal star columns, one for each label added below.
            for (int column = 0; column < 5; column++)
            {
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            }

            grid.Children.Add(CreateHeaderLabel("Item", 0));
            grid.Children.Add(CreateHeaderLabel("Qtyo", 1));
            grid.Children.Add(CreateHeaderLabel("Qtyp", 2));
            grid.Children.Add(CreateHeaderLabel("Wgt", 3));
            grid.Children.Add(CreateHeaderLabel("Valid", 4));

            return grid;
        }

        private Label CreateHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)GetResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // Without this, every label would stack in column 0.
            Grid.SetColumn(label, column);
            return label;
        }

        private object GetResource(string key)
        {
            // Page resources take precedence. The application dictionary's indexer throws if the
            // key is missing there too.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }
            return Application.Current.Resources[key];
        }
    }
}
