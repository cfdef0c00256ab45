/*
 * Builds the header row for the delivery list as a three-column grid. Its first column is a bold
 * label showing the bound delivery count, and the other two hold fixed "Vehicle" and "Date"
 * captions. Styles and colours come from the page's resources, falling back to the application's.
 */
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Properties;
using FreshMvvm;
using Newtonsoft.Json;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;
using ZXing;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        private DataTemplate CreateDeliveryHeaderTemplate()
        {
            // The factory lambda runs each time the template is instantiated, so each header gets
            // its own fresh grid and labels.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                    Padding = new Thickness(5d, 5d, 5d, 5d)
                };
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Three star-sized columns split the width evenly, each taking a third.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var idLabel = new Label { Style = (Style)FindPageResource("LabelBoldStyle") };
                // The path resolves against the header's BindingContext, so with 4 deliveries the
                // text reads "ID (4)".
                idLabel.SetBinding(Label.TextProperty, new Binding("Deliveries.Count", stringFormat: "ID ({0})"));
                Grid.SetColumn(idLabel, 0);
                grid.Children.Add(idLabel);

                var vehicleLabel = new Label { Text = "Vehicle", Style = (Style)FindPageResource("LabelBoldStyle") };
                Grid.SetColumn(vehicleLabel, 1);
                grid.Children.Add(vehicleLabel);

                var dateLabel = new Label { Text = "Date", Style = (Style)FindPageResource("LabelBoldStyle") };
                Grid.SetColumn(dateLabel, 2);
                grid.Children.Add(dateLabel);

                return grid;
            });
        }

        private object FindPageResource(string key)
        {
            // A page-level entry takes precedence over an application-level one with the same key.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            // The dictionary indexer throws KeyNotFoundException when neither level defines the
            // key.
            return Application.Current.Resources[key];
        }
    }
}
