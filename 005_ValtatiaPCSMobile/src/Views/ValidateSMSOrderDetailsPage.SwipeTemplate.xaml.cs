/*
 * Builds the swipe row for validated order items: a two-column grid holding an edit action and a
 * clear action. Each action is a full-size colored grid with a centered 35-point icon. Its tap
 * recognizer gets its command from the binding context of the lvValidatedOrderItems list view.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class ValidateSMSOrderDetailsPage : BasePage
    {
        private DataTemplate CreateValidatedOrderItemSwipeTemplate()
        {
            // The lambda runs for each row the template creates, so every row gets its own grid
            // and tap recognizers.
            return new DataTemplate(() =>
            {
                var swipeGrid = new Grid();
                // Two star columns split the width evenly, with edit in column 0 and clear in
                // column 1.
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var editOrderDetailTap = new TapGestureRecognizer { StyleId = "EditOrderDetailTap" };
                swipeGrid.Children.Add(CreateSwipeAction(Color.FromHex("#009EDA"), 0, "Edit128.png",
                    editOrderDetailTap, "BindingContext.EditOrderDetailCommand"));

                var clearTap = new TapGestureRecognizer();
                swipeGrid.Children.Add(CreateSwipeAction(Color.FromHex("#DC595F"), 1, "SpreadsheetEmptyRefresh64.png",
                    clearTap, "BindingContext.ClearCommand"));

                return swipeGrid;
            });
        }

        private Grid CreateSwipeAction(Color backgroundColor, int column, string imageSource, TapGestureRecognizer tap, string commandPath)
        {
            var actionGrid = new Grid
            {
                BackgroundColor = backgroundColor,
                HorizontalOptions = LayoutOptions.Fill,
                VerticalOptions = LayoutOptions.Fill
            };
            Grid.SetColumn(actionGrid, column);

            // The binding's source is the list view, not the row's item, so the path through
            // BindingContext reaches the command held by the list's context.
            tap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding(commandPath, source: lvValidatedOrderItems));
            // Path "." resolves to the source itself, so the command receives the list view rather
            // than the swiped item.
            tap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvValidatedOrderItems));
            actionGrid.GestureRecognizers.Add(tap);

            // The outer grid fills the cell and carries the color and tap, while this inner grid
            // keeps the icon centered.
            var imageGrid = new Grid
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center
            };

            var image = new Image
            {
                HeightRequest = 35d,
                WidthRequest = 35d,
                BackgroundColor = Color.Transparent,
                Source = ImageSource.FromFile(imageSource)
            };
            Grid.SetColumn(image, 0);
            Grid.SetRow(image, 0);

            imageGrid.Children.Add(image);
            actionGrid.Children.Add(imageGrid);
            return actionGrid;
        }
    }
}
