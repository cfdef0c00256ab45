/*
 * Builds the list-row template for validated order lines on the delivery validation page. Each row
 * is a three-column grid: a thin divider strip, then order ID with picked and validated
 * quantities, then product code with a description spanning the last two columns. Every text label
 * binds to a property on the row's item and takes its colour from that item's TextColour.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Xamarin.Essentials;
using Xamarin.Forms;
namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        private DataTemplate CreateValidatedLineTemplate()
        {
            // The factory runs each time the template creates content, so every row gets its own
            // grid and labels rather than sharing controls.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 5, 5, 5),
                    RowSpacing = 1
                };
                // Row 0 is a fixed two-unit strip for the divider; rows 1 and 2 size to their
                // labels.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var divider = new Label { Style = FindStyle("LabelDividerStyle") };
                Grid.SetRow(divider, 0);
                // Spanning all three columns makes the divider a full-width separator above each
                // row's content.
                Grid.SetColumnSpan(divider, 3);
                grid.Children.Add(divider);

                var orderLabel = CreateLineLabel("OrderID");
                Grid.SetRow(orderLabel, 1);
                Grid.SetColumn(orderLabel, 0);
                grid.Children.Add(orderLabel);

                var pickedLabel = CreateLineLabel("PickedQty");
                Grid.SetRow(pickedLabel, 1);
                Grid.SetColumn(pickedLabel, 1);
                grid.Children.Add(pickedLabel);

                var validatedLabel = CreateLineLabel("ValidatedQty");
                Grid.SetRow(validatedLabel, 1);
                Grid.SetColumn(validatedLabel, 2);
                grid.Children.Add(validatedLabel);

                var productCodeLabel = CreateLineLabel("ProductCode");
                Grid.SetRow(productCodeLabel, 2);
                Grid.SetColumn(productCodeLabel, 0);
                grid.Children.Add(productCodeLabel);

                var descriptionLabel = CreateLineLabel("ProductDescription");
                Grid.SetRow(descriptionLabel, 2);
                Grid.SetColumn(descriptionLabel, 1);
                // Columns 1 and 2 together give the description more width than the two quantity
                // columns above it.
                Grid.SetColumnSpan(descriptionLabel, 2);
                grid.Children.Add(descriptionLabel);

                return grid;
            });
        }

        private static Label CreateLineLabel(string textPath)
        {
            var label = new Label();
            // The path is resolved against the row's binding context, so it must name a property
            // on the item type.
            label.SetBinding(Label.TextProperty, new Binding(textPath));
            label.SetBinding(Label.TextColorProperty, new Binding("TextColour"));
            return label;
        }

    }
}
