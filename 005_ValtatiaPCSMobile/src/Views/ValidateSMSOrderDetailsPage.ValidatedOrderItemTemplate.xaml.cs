/*
 * Supplies the row template for validated order lines. Each row it creates is a new five-column
 * grid whose labels bind, by ValidateSMSOrders property name, to that row's item, so the cells
 * line up under the header's equal star columns.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        private DataTemplate CreateValidatedOrderItemTemplate()
        {
            // One row per order line, in the five columns of the header (CreateLineHeader).
            return new DataTemplate(() =>
            {
                var grid = new Grid { Padding = new Thickness(5, 0, 5, 0) };
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                for (int column = 0; column < 5; column++)
                {
                    grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                }

                grid.Children.Add(CreateItemLabel(nameof(ValidateSMSOrders.ProductCode), 0));
                grid.Children.Add(CreateItemLabel(nameof(ValidateSMSOrders.ItemQty), 1));
                grid.Children.Add(CreateItemLabel(nameof(ValidateSMSOrders.ValidatedQty), 2));
                grid.Children.Add(CreateItemLabel(nameof(ValidateSMSOrders.ValidatedWeight), 3));
                grid.Children.Add(CreateItemLabel(nameof(ValidateSMSOrders.Validated), 4));
                return grid;
            });
        }

        private Label CreateItemLabel(string path, int column)
        {
            var label = new Label { VerticalTextAlignment = TextAlignment.Center };
            // The nameof paths only check the names against ValidateSMSOrders when compiling. The
            // binding resolves against each row's BindingContext. With no StringFormat, a value
            // shows as plain text, so Validated reads True or False.
            label.SetBinding(Label.TextProperty, path);
            Grid.SetColumn(label, column);
            return label;
        }
    }
}
