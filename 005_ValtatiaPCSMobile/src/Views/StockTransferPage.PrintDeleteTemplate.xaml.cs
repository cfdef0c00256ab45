/*
 * Builds the row template for the stock transfer list: a strip with a blue print tile and a red
 * delete tile side by side. Each tile is shown or hidden by a flag on the row's item. A tap on
 * either tile runs a command found on the list view's BindingContext and passes it the list view
 * itself.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Syncfusion.Licensing;
using Syncfusion.XForms.Buttons;
using Syncfusion.XForms.TabView;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        protected void SetListViewItemTemplate()
        {
            // The factory runs each time a row view is made, so every row gets its own grid,
            // gestures and images, and bindings without a source resolve against that row's item.
            lvStockTransfers.ItemTemplate = new DataTemplate(() =>
            {
                var dock = new Grid();
                // Widths are absolute, so a hidden tile keeps its 80-unit column and the delete
                // tile stays in column 1; the strip is 160 units wide.
                dock.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(80) });
                dock.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(80) });

                // Print Button

                var printButton = new Grid { BackgroundColor = Color.FromRgb(0, 158, 218) };
                // The print tile shows only where the row item's CustomerOrderReprint is true.
                printButton.SetBinding(Grid.IsVisibleProperty, "CustomerOrderReprint");
                var printTap = new TapGestureRecognizer();
                // With the list view as source, the path resolves the command on the list view's
                // context rather than on the row item.
                printTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.PrintLabelQtyCommand", source: lvStockTransfers));
                // The "." path hands the list view object itself to the command, not the tapped
                // row's item.
                printTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvStockTransfers));
                printButton.GestureRecognizers.Add(printTap);
                // The centred wrapper keeps the 35 by 35 icon in the middle of the tile.
                printButton.Children.Add(new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center,
                    Children =
                    {
                        new Image
                        {
                            Source = "Printer128.png",
                            BackgroundColor = Color.Transparent,
                            WidthRequest = 35,
                            HeightRequest = 35,
                        },
                    },
                });

                // Delete Button


                var deleteButton = new Grid { BackgroundColor = Color.FromRgb(220, 89, 95) };
                // Visibility follows the row item's IsCyreBex, so the delete tile only appears
                // where that flag is true.
                deleteButton.SetBinding(Grid.IsVisibleProperty, "IsCyreBex");
                var deleteTap = new TapGestureRecognizer();
                // The delete tap is wired like the print tap: DeleteCommand comes from the list
                // view's context, and the list view is the parameter.
                deleteTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.DeleteCommand", source: lvStockTransfers));
                deleteTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvStockTransfers));
                deleteButton.GestureRecognizers.Add(deleteTap);

                deleteButton.Children.Add(new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center,
                    Children =
                    {
                        new Image
                        {
                            Source = "Delete.png",
                            BackgroundColor = Color.Transparent,
                            WidthRequest = 35,
                            HeightRequest = 35,
                        },
                    },
                });

                // Grid.Children.Add takes the column first, then the row: print goes in column 0
                // and delete in column 1, both in row 0.
                dock.Children.Add(printButton, 0, 0);
                dock.Children.Add(deleteButton, 1, 0);

                return dock;
            });
        }
    }
}
