/*
 * Builds the swipe panel shown behind rows of the page's `slvList` list. The panel has two tiles
 * side by side: a blue edit tile that runs the view model's `ManualCommand`, and a red tile that
 * runs `ClearCommand`. Both commands are found through the list's binding context, so they come
 * from the page's view model rather than from the row item.
 */
using Valtatia.PCS.Mobile.Enums;
using FreshMvvm;
using Plugin.SimpleAudioPlayer;
using Syncfusion.Data;
using Syncfusion.DataSource;
using Syncfusion.SfAutoComplete.XForms;
using Syncfusion.XForms.ComboBox;
using Syncfusion.XForms.PopupLayout;
using Syncfusion.XForms.TextInputLayout;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        private DataTemplate CreateSwipeTemplate()
        {
            // The factory lambda runs for each template instance, so every row gets its own grids,
            // images and tap recognizers instead of sharing one tree.
            return new DataTemplate(() =>
            {
                var swipeGrid = new Grid();
                // Two star columns split the panel evenly, so each tile takes half the swipe
                // width.
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var manualGrid = new Grid
                {
                    BackgroundColor = Color.FromHex("#009EDA"),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(manualGrid, 0);

                var manualTap = new TapGestureRecognizer();
                // Setting the source to `slvList` makes the path resolve against the list's
                // `BindingContext`, not the row's item. The binding also follows any later change
                // of that context.
                manualTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.ManualCommand", source: slvList));
                // The path "." with the list as source passes the list control itself as the
                // command parameter, not the swiped row's item.
                manualTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: slvList));
                manualGrid.GestureRecognizers.Add(manualTap);

                var manualIconGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                var manualImage = new Image
                {
                    HeightRequest = 35,
                    WidthRequest = 35,
                    BackgroundColor = Color.Transparent,
                    Source = "Edit128.png"
                };
                // The icon grid has no row or column definitions, so cell 0,0 is its only cell and
                // the image is centred by its parent.
                Grid.SetColumn(manualImage, 0);
                Grid.SetRow(manualImage, 0);
                manualIconGrid.Children.Add(manualImage);
                manualGrid.Children.Add(manualIconGrid);
                swipeGrid.Children.Add(manualGrid);

                var clearGrid = new Grid
                {
                    BackgroundColor = Color.FromHex("#DC595F"),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                // Column 1 puts the clear tile in the right half, next to the edit tile in column
                // 0.
                Grid.SetColumn(clearGrid, 1);

                var clearTap = new TapGestureRecognizer();
                clearTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.ClearCommand", source: slvList));
                clearTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: slvList));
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

                // Both tiles fill their cells, so the tap area covers each whole half, not just
                // the 35-unit icon.
                return swipeGrid;
            });
        }
    }
}
