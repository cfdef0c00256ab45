/*
 * Builds the swipe view shown behind an order detail row: a two-column grid whose right half is a
 * red panel holding a centered 28x28 delete icon. Tapping that panel runs DeleteCommand from
 * lstOrderDetailList's binding context, with the list control itself as the command parameter.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Models;
using Xamarin.Forms;
using Syncfusion.SfAutoComplete.XForms;
using Syncfusion.ListView.XForms;
using Xamarin.Essentials;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class CreateOrderPage : BaseScannerPage
    {
        private DataTemplate CreateDeleteSwipeTemplate()
        {
            // The lambda runs on every instantiation of the template, so each swiped row gets its
            // own grid and gesture recognizer.
            return new DataTemplate(() =>
            {
                var swipeGrid = new Grid();
                // Two equal star columns; the left one stays empty, so the delete panel covers
                // only the right half.
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                swipeGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var deleteGrid = new Grid
                {
                    BackgroundColor = Color.FromRgb(220, 89, 95),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(deleteGrid, 1);

                var deleteTap = new TapGestureRecognizer();
                // The source is the list, not the row, so the command is resolved from the list's
                // binding context rather than from the row's item.
                deleteTap.SetBinding(TapGestureRecognizer.CommandProperty,
                    new Binding("BindingContext.DeleteCommand", source: lstOrderDetailList));
                deleteTap.SetBinding(TapGestureRecognizer.CommandParameterProperty,
                    new Binding(Binding.SelfPath, source: lstOrderDetailList));
                deleteGrid.GestureRecognizers.Add(deleteTap);

                var iconGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };

                var deleteImage = new Image
                {
                    HeightRequest = 28,
                    WidthRequest = 28,
                    BackgroundColor = Color.Transparent,
                    Source = ImageSource.FromFile("Delete.png")
                };
                Grid.SetColumn(deleteImage, 0);
                Grid.SetRow(deleteImage, 0);

                iconGrid.Children.Add(deleteImage);
                // The fill-sized red panel takes the taps, while the inner grid only centers the
                // icon.
                deleteGrid.Children.Add(iconGrid);
                swipeGrid.Children.Add(deleteGrid);

                return swipeGrid;
            });
        }
    }
}
