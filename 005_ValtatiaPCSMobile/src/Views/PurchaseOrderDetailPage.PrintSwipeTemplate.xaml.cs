/*
 * Builds the swipe-action template for the purchase order detail list. Each use yields a strip of
 * three 80-unit cells holding a print, an edit and a clear action. Each cell is a coloured grid
 * that fills its column and carries a tap recognizer, with a 35-unit icon centred inside it. All
 * three taps look up their command through the BindingContext of orderDetailItems2 and pass
 * orderDetailItems2 itself as the parameter. Only the print cell reads the row's own data, through
 * its visibility binding.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Modals;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Syncfusion.XForms.Buttons;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        /// <summary>
        /// Returns a template rather than a view, so the lambda runs again each time the template
        /// is instantiated. Each use therefore gets its own grids and recognizers instead of
        /// sharing one instance.
        /// </summary>
        public DataTemplate LoadDataTemplate()
        {
            return new DataTemplate(() =>
            {
                // Three fixed 80-unit columns give a 240-unit strip, and the three action cells
                // below go into columns 0, 1 and 2.
                Grid grid = new Grid()
                {
                    ColumnDefinitions = {
                        new ColumnDefinition() { Width=new GridLength(80) },
                        new ColumnDefinition() { Width=new GridLength(80) },
                        new ColumnDefinition() { Width=new GridLength(80) }
                    }
                };

                #region Cyrebex

                // Fills its whole cell, so a tap anywhere in the 80-unit column reaches the
                // recognizer attached to it, not only a tap on the icon.
                Grid serialGrid2 = new Grid()
                {
                    BackgroundColor = Color.LightSeaGreen,
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(serialGrid2, 0);
                // Binds against the row's order line, so the print action shows only where that
                // line's IsCyreBex is true. When hidden, column 0 stays 80 wide but is left empty.
                serialGrid2.SetBinding(IsVisibleProperty, "IsCyreBex");

                TapGestureRecognizer printOrderItemTapRecognizer2 = new TapGestureRecognizer();
                // The path starts at BindingContext on orderDetailItems2, so the command is looked
                // up on that element's context, not on the row item the template is bound to.
                printOrderItemTapRecognizer2.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.PrintOrderDetailCommand", source: orderDetailItems2));
                // Binding to "." with an explicit source yields the source itself, so the command
                // receives orderDetailItems2 rather than the row's data.
                printOrderItemTapRecognizer2.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: orderDetailItems2));
                serialGrid2.GestureRecognizers.Add(printOrderItemTapRecognizer2);

                // Sized to its content and centred, which keeps the 35-unit icon in the middle of
                // the cell while the outer grid still takes the taps.
                Grid printGrid2 = new Grid()
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                Image youInfoCheckImage2 = new Image()
                {
                    Source = "Printer128.png",
                    HeightRequest = 35,
                    WidthRequest = 35,
                    BackgroundColor = Color.Transparent
                };
                // Puts the icon in the inner grid's only cell.
                Grid.SetColumn(youInfoCheckImage2, 0);
                Grid.SetRow(youInfoCheckImage2, 0);
                printGrid2.Children.Add(youInfoCheckImage2);
                serialGrid2.Children.Add(printGrid2);
                #endregion

                #region Edit Serails

                Grid editDateGrid2 = new Grid()
                {
                    BackgroundColor = Color.FromRgba(0, 158, 218, 255),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(editDateGrid2, 1);

                TapGestureRecognizer editItemTapRecognizer2 = new TapGestureRecognizer();
                editItemTapRecognizer2.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.EditOrderDetailCommand", source: orderDetailItems2));
                editItemTapRecognizer2.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: orderDetailItems2));
                // This recognizer has both a bound command and a Tapped handler, so one tap drives
                // both. The print and clear cells use the command alone.
                editItemTapRecognizer2.Tapped += EditOrderDetailTap_Tapped;
                editDateGrid2.GestureRecognizers.Add(editItemTapRecognizer2);


                Grid editGrid2 = new Grid()
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                Image editImage2 = new Image()
                {
                    Source = "Edit128.png",
                    HeightRequest = 35,
                    WidthRequest = 35,
                    BackgroundColor = Color.Transparent
                };
                Grid.SetColumn(editImage2, 0);
                Grid.SetRow(editImage2, 0);
                editGrid2.Children.Add(editImage2);
                editDateGrid2.Children.Add(editGrid2);
                #endregion

                #region Clear

                Grid clearGrid2 = new Grid()
                {
                    BackgroundColor = Color.FromRgba(220, 89, 95, 255),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                // Column 2 is the rightmost cell of the strip.
                Grid.SetColumn(clearGrid2, 2);

                TapGestureRecognizer clearItemTapRecognizer2 = new TapGestureRecognizer();
                clearItemTapRecognizer2.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.ClearCommand", source: orderDetailItems2));
                clearItemTapRecognizer2.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: orderDetailItems2));
                clearGrid2.GestureRecognizers.Add(clearItemTapRecognizer2);

                Grid clearImageGrid2 = new Grid()
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                Image clearImage2 = new Image()
                {
                    Source = "SpreadsheetEmptyRefresh64.png",
                    HeightRequest = 35,
                    WidthRequest = 35,
                    BackgroundColor = Color.Transparent
                };
                Grid.SetColumn(clearImage2, 0);
                Grid.SetRow(clearImage2, 0);
                clearImageGrid2.Children.Add(clearImage2);
                clearGrid2.Children.Add(clearImageGrid2);
                #endregion
                // Each cell's position comes from the SetColumn calls above. The order of adding
                // only sets the drawing order, which has no visible effect here because the cells
                // do not overlap.
                grid.Children.Add(serialGrid2);
                grid.Children.Add(editDateGrid2);
                grid.Children.Add(clearGrid2);

                return grid;
            });
        }
    }
}
