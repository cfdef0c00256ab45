/*
 * Builds the swipe-action template for order detail rows: a two-column grid with an edit panel on
 * the left and a clear panel on the right, each filling its column and showing a centred 28x28
 * icon. Both panels run commands taken from the BindingContext of orderDetailItems, and each
 * passes orderDetailItems itself as the command parameter.
 */
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Syncfusion.XForms.Buttons;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Controls;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        private DataTemplate CreateOrderDetailSwipeTemplate()
        {
            // The lambda runs each time the template is realised, so every swipe view gets its own
            // grid, recognizers and images.
            return new DataTemplate(() =>
            {
                var swipeGrid = new Grid();
                // Two fixed 80-unit columns make the swipe area 160 units wide, with edit in
                // column 0 and clear in column 1.
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 80 });
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 80 });

                var editGrid = new Grid
                {
                    BackgroundColor = Color.FromHex("#009EDA"),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(editGrid, 0);

                var editOrderDetailTap = new TapGestureRecognizer { StyleId = "EditOrderDetailTap" };
                // The path starts at orderDetailItems, so the command is looked up on that
                // element's BindingContext rather than on the row's own data.
                editOrderDetailTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.EditOrderDetailCommand", source: orderDetailItems));
                // The path "." with an explicit source binds the parameter to the orderDetailItems
                // element itself, not to the swiped row item.
                editOrderDetailTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: orderDetailItems));
                // A tap raises this Tapped handler in addition to running the bound edit command.
                editOrderDetailTap.Tapped += EditOrderDetailTap_Tapped;
                editGrid.GestureRecognizers.Add(editOrderDetailTap);

                var editIconGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                var editImage = new Image
                {
                    HeightRequest = 28,
                    WidthRequest = 28,
                    BackgroundColor = Color.Transparent,
                    Source = "Edit128.png"
                };
                // The icon grid has no row or column definitions, so cell 0,0 is its single
                // default cell.
                Grid.SetColumn(editImage, 0);
                Grid.SetRow(editImage, 0);
                editIconGrid.Children.Add(editImage);
                editGrid.Children.Add(editIconGrid);
                swipeGrid.Children.Add(editGrid);

                var clearGrid = new Grid
                {
                    BackgroundColor = Color.FromHex("#DC595F"),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(clearGrid, 1);

                // Unlike the edit tap, this recognizer has no StyleId and no Tapped handler, so a
                // tap only runs the bound clear command.
                var clearTap = new TapGestureRecognizer();
                clearTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.ClearCommand", source: orderDetailItems));
                clearTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: orderDetailItems));
                clearGrid.GestureRecognizers.Add(clearTap);

                var clearIconGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                var clearImage = new Image
                {
                    HeightRequest = 28,
                    WidthRequest = 28,
                    BackgroundColor = Color.Transparent,
                    Source = "SpreadsheetEmptyRefresh64.png"
                };
                Grid.SetColumn(clearImage, 0);
                Grid.SetRow(clearImage, 0);
                clearIconGrid.Children.Add(clearImage);
                clearGrid.Children.Add(clearIconGrid);
                swipeGrid.Children.Add(clearGrid);

                return swipeGrid;
            });
        }
    }
}
