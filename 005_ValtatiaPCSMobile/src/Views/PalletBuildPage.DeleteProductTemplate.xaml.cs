/*
 * Builds a data template for a red, full-width delete area with a centered 28-unit delete icon.
 * Tapping anywhere on the area runs the DeleteProduct command found on the binding context of
 * productItems.
 */
using Acr.UserDialogs;
using FreshMvvm;
using Valtatia.PCS.Mobile.Controls;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Valtatia.PCS.Mobile.Custom_Classes;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildPage : BasePalletBuildPage
    {
        private DataTemplate CreateDeleteProductTemplate()
        {
            // The factory lambda runs once for each realized item, so every row gets its own views
            // and gesture recognizer.
            return new DataTemplate(() =>
            {
                var deleteTap = new TapGestureRecognizer();
                // Binding to productItems makes the command resolve against the list's context
                // rather than the row's item.
                deleteTap.SetBinding(TapGestureRecognizer.CommandProperty,
                    new Binding("BindingContext.DeleteProduct", source: productItems));

                var deleteIcon = new Image
                {
                    HeightRequest = 28,
                    WidthRequest = 28,
                    BackgroundColor = Color.Transparent,
                    Source = "Delete.png"
                };
                Grid.SetColumn(deleteIcon, 0);
                Grid.SetRow(deleteIcon, 0);

                var iconHolder = new Grid
                {
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center
                };
                // The centered inner grid keeps the icon at 28x28 while the outer grid fills and
                // colors the whole cell.
                iconHolder.Children.Add(deleteIcon);

                var deleteArea = new Grid
                {
                    BackgroundColor = Color.FromRgb(220, 89, 95),
                    HorizontalOptions = LayoutOptions.Fill,
                    VerticalOptions = LayoutOptions.Fill
                };
                Grid.SetColumn(deleteArea, 0);
                // The recognizer sits on the outer area, so taps on the colored margin count, not
                // just taps on the icon.
                deleteArea.GestureRecognizers.Add(deleteTap);
                deleteArea.Children.Add(iconHolder);

                var root = new Grid();
                // A single star column lets deleteArea span the full width of the template.
                root.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                root.Children.Add(deleteArea);
                return root;
            });
        }
    }
}
