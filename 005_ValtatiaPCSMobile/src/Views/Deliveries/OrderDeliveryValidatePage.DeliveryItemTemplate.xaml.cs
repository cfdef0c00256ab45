/*
 * Builds, in code, the row template for the page's delivery list: a grid with a thin styled
 * divider over three equal columns of labels bound to each item's DeliveryID, Vehicle and
 * DeliveryDate. The divider's style is looked up by key, first in the page's resources and then in
 * the application's.
 */
namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    using Acr.UserDialogs;
    using Valtatia.PCS.Mobile.Exceptions;
    using FreshMvvm;
    using Syncfusion.Licensing;
    using global::Xamarin.Forms;
    using global::Xamarin.Forms.Xaml;

    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        private DataTemplate CreateDeliveryItemTemplate()
        {
            // The factory lambda runs each time the template is inflated, so every row gets its
            // own grid and labels, and the bindings resolve against that row's item.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 5, 5, 5),
                    RowSpacing = 1
                };
                // Row 0 is fixed at 2 units for the divider; row 1 sizes itself to the labels.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Three star columns share the width equally, so a 300-unit-wide row gives each
                // label 100.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                // If no style is found for this key, the divider is left with no style set.
                var divider = new Label { Style = FindStyle("LabelDividerStyle") };
                Grid.SetRow(divider, 0);
                Grid.SetColumnSpan(divider, 3);
                grid.Children.Add(divider);

                var deliveryIdLabel = new Label();
                deliveryIdLabel.SetBinding(Label.TextProperty, new Binding("DeliveryID"));
                Grid.SetRow(deliveryIdLabel, 1);
                Grid.SetColumn(deliveryIdLabel, 0);
                grid.Children.Add(deliveryIdLabel);

                var vehicleLabel = new Label();
                vehicleLabel.SetBinding(Label.TextProperty, new Binding("Vehicle"));
                Grid.SetRow(vehicleLabel, 1);
                Grid.SetColumn(vehicleLabel, 1);
                grid.Children.Add(vehicleLabel);

                var deliveryDateLabel = new Label();
                deliveryDateLabel.SetBinding(Label.TextProperty, new Binding("DeliveryDate"));
                Grid.SetRow(deliveryDateLabel, 1);
                Grid.SetColumn(deliveryDateLabel, 2);
                grid.Children.Add(deliveryDateLabel);

                return grid;
            });
        }

        private Style FindStyle(string key)
        {
            // A page-level entry under this key wins, and if it is not a Style the method returns
            // null without checking application resources.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value as Style;
            }

            if (Application.Current != null && Application.Current.Resources != null
                && Application.Current.Resources.TryGetValue(key, out value))
            {
                return value as Style;
            }

            return null;
        }
    }
}
