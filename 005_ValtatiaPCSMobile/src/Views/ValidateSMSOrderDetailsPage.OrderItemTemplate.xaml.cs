/*
 * Builds the per-item data template for the order item list in code instead of XAML. Each row is a
 * two-row grid whose background binds to BackgroundColour: a five-column quantity row (type,
 * ordered quantity, validated quantity, validated weight, a read-only validated checkbox) above a
 * product row of code and description. Text cells come from CreateCellLabel, which binds a
 * vertically centred label to the named item property.
 */
using Syncfusion.XForms.Buttons;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        private DataTemplate CreateOrderItemTemplate()
        {
            // The factory lambda runs once for each displayed item, so every row gets its own
            // controls and bindings.
            return new DataTemplate(() =>
            {
                var itemGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                itemGrid.SetBinding(VisualElement.BackgroundColorProperty, "BackgroundColour");
                // The top row is fixed at 25 units for the quantity line; the Auto row below grows
                // with the description.
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = 25 });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var quantityGrid = new Grid();
                quantityGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                for (int column = 0; column < 5; column++)
                {
                    quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                }

                quantityGrid.Children.Add(CreateCellLabel("ItemType", null), 0, 0);
                // F1 shows one decimal place, so 12 appears as "12.0"; the weight's F3 turns 2.5
                // into "2.500".
                quantityGrid.Children.Add(CreateCellLabel("ItemQty", "{0:F1}"), 1, 0);
                quantityGrid.Children.Add(CreateCellLabel("ValidatedQty", "{0:F1}"), 2, 0);
                quantityGrid.Children.Add(CreateCellLabel("ValidatedWeight", "{0:F3}"), 3, 0);

                // Disabled so the user cannot toggle it; it only reflects the bound Validated
                // value.
                var validatedCheckBox = new SfCheckBox { IsEnabled = false };
                validatedCheckBox.SetBinding(SfCheckBox.IsCheckedProperty, "Validated");
                quantityGrid.Children.Add(validatedCheckBox, 4, 0);

                itemGrid.Children.Add(quantityGrid, 0, 0);

                var productGrid = new Grid();
                productGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // The product code gets a fixed 90 units and the description takes the remaining
                // width.
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 90 });
                productGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                productGrid.Children.Add(CreateCellLabel("ProductCode", null), 0, 0);

                var descriptionLabel = CreateCellLabel("ProductDescription", null);
                descriptionLabel.MaxLines = 4;
                productGrid.Children.Add(descriptionLabel, 1, 0);

                itemGrid.Children.Add(productGrid, 0, 1);

                return itemGrid;
            });
        }

        private static Label CreateCellLabel(string path, string stringFormat)
        {
            var label = new Label { VerticalTextAlignment = TextAlignment.Center };
            // A null stringFormat shows the bound value with default string conversion.
            label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
            return label;
        }
    }
}
