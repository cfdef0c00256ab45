/*
 * Builds the swipe-action content for stock transfer rows as a two-column grid, with a blue print
 * cell on the left and a red delete cell on the right. Each cell shows or hides itself from a flag
 * on the row's item, but its tap command comes from the list view's binding context, so the
 * actions reach the page-level view model.
 */
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        /// <summary>
        /// Returns the template typed as object, so callers cast it to DataTemplate; the lambda
        /// runs once per created row and builds a new grid each time.
        /// </summary>
        public  object LoadDataTemplate()
        {
            return new global::Xamarin.Forms.DataTemplate(() =>
            {
                var grid = new Grid { };
                // Both columns have a fixed 80-unit width, so a hidden cell still reserves its
                // column.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = 80 });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = 80 });

                // Looked up on each template run and used as the binding source for both commands
                // and their parameters.
                var listView = this.FindByName<object>("lvStockTransfers");

                var printGrid = new Grid { BackgroundColor = Color.FromRgb(0, 158, 218) };
                Grid.SetColumn(printGrid, 0);
                // With no source set, this binds to the row item, so the item's
                // CustomerOrderReprint decides whether print is offered.
                printGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("CustomerOrderReprint"));
                var printTap = new TapGestureRecognizer();
                printTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.PrintLabelQtyCommand", source: listView));
                // The "." path with the list view as source makes the parameter the list view
                // object itself, not the row item.
                printTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: listView));
                printGrid.GestureRecognizers.Add(printTap);
                var printImage = new Image { HeightRequest = 35, WidthRequest = 35, BackgroundColor = Color.Transparent, Source = "Printer128.png" };
                Grid.SetColumn(printImage, 0);
                Grid.SetRow(printImage, 0);
                // The centered inner grid keeps the 35x35 icon in the middle of the colored cell.
                printGrid.Children.Add(
                                                        new Grid
                                                        {
                                                            VerticalOptions = LayoutOptions.Center, HorizontalOptions = LayoutOptions.Center,
                                                            Children = { printImage }
                                                        }
                                                    );
                var deleteGrid = new Grid { BackgroundColor = Color.FromRgb(220, 89, 95) };
                Grid.SetColumn(deleteGrid, 1);
                // Delete is shown only when the item's IsStockTransfer is true.
                deleteGrid.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsStockTransfer"));
                var deleteTap = new TapGestureRecognizer();
                deleteTap.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.DeleteCommand", source: listView));
                deleteTap.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: listView));
                deleteGrid.GestureRecognizers.Add(deleteTap);
                var deleteImage = new Image { HeightRequest = 35, WidthRequest = 35, BackgroundColor = Color.Transparent, Source = "Delete.png" };
                Grid.SetColumn(deleteImage, 0);
                Grid.SetRow(deleteImage, 0);
                deleteGrid.Children.Add(
                                                        new Grid
                                                        {
                                                            VerticalOptions = LayoutOptions.Center, HorizontalOptions = LayoutOptions.Center,
                                                            Children = { deleteImage }
                                                        }
                                                    );

                grid.Children.Add(printGrid);
                grid.Children.Add(deleteGrid);

                return grid;
            });
        }
    }
}
