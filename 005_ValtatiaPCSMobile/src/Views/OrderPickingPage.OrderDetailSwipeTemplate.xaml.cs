/*
 * Builds the swipe-action view for order detail rows: a two-column grid with a blue edit cell and
 * a red clear cell, each showing a centered icon. Each cell's tap runs a command taken from the
 * list view's binding context. This means the commands come from the list's context and not from
 * the swiped row's item.
 */
using Valtatia.PCS.Mobile.Controls;
using Newtonsoft.Json;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Views;
using Valtatia.PCS.Mobile.Custom_Classes;
using Xamarin.Essentials;
using Syncfusion.Licensing;
using ZXing.QrCode;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Modals;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        /// <summary>
        /// The DataTemplate lambda runs each time a view is created, so every swipe gets its own
        /// grids, images and tap recognizers.
        /// </summary>
        private DataTemplate CreateOrderDetailSwipeTemplate()
        {
            return new DataTemplate(() =>
            {
                var swipeGrid = new Grid();
                // Two fixed 80-unit columns make the action area 160 units wide.
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 80 });
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = 80 });

                // Edit action
                var editGrid = new Grid
                {
                    BackgroundColor = Color.FromHex("#009EDA"),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                // The outer cell fills its column, so a tap anywhere in the colored area reaches
                // the recognizer, not just a tap on the icon.
                Grid.SetColumn(editGrid, 0);

                var editOrderDetailTap = new TapGestureRecognizer();
                // Because the source is lvOrderDetailItems, the path is resolved against the
                // list's BindingContext. It then follows that context if it changes.
                editOrderDetailTap.SetBinding(TapGestureRecognizer.CommandProperty,
                    new Binding("BindingContext.EditOrderDetailCommand", source: lvOrderDetailItems));
                // The path "." binds to the source itself, so the command parameter is the list
                // view rather than the swiped item.
                editOrderDetailTap.SetBinding(TapGestureRecognizer.CommandParameterProperty,
                    new Binding(".", source: lvOrderDetailItems));
                editGrid.GestureRecognizers.Add(editOrderDetailTap);

                // An inner centered grid keeps the 35x35 icon in the middle while the outer grid
                // still fills the cell.
                var editIconGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                var editImage = new Image
                {
                    HeightRequest = 35,
                    WidthRequest = 35,
                    BackgroundColor = Color.Transparent,
                    Source = "Edit128.png"
                };
                Grid.SetColumn(editImage, 0);
                Grid.SetRow(editImage, 0);
                editIconGrid.Children.Add(editImage);
                editGrid.Children.Add(editIconGrid);
                swipeGrid.Children.Add(editGrid);

                // Clear action
                var clearGrid = new Grid
                {
                    BackgroundColor = Color.FromHex("#DC595F"),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                // Column 1 puts the clear action to the right of the edit action.
                Grid.SetColumn(clearGrid, 1);

                var clearTap = new TapGestureRecognizer();
                // Uses the same binding pattern as the edit action, but with ClearCommand, and
                // also passes the list view as the parameter.
                clearTap.SetBinding(TapGestureRecognizer.CommandProperty,
                    new Binding("BindingContext.ClearCommand", source: lvOrderDetailItems));
                clearTap.SetBinding(TapGestureRecognizer.CommandParameterProperty,
                    new Binding(".", source: lvOrderDetailItems));
                clearGrid.GestureRecognizers.Add(clearTap);

                var clearIconGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                var clearImage = new Image
                {
                    HeightRequest = 35,
                    WidthRequest = 35,
                    BackgroundColor = Color.Transparent,
                    Source = "SpreadsheetEmptyRefresh64.png"
                };
                Grid.SetColumn(clearImage, 0);
                Grid.SetRow(clearImage, 0);
                clearIconGrid.Children.Add(clearImage);
                clearGrid.Children.Add(clearIconGrid);
                swipeGrid.Children.Add(clearGrid);

                // Both action cells are children of this grid, which is the template's root view.
                return swipeGrid;
            });
        }
    }
}
