/*
 * Builds a delete-action item template: a full-size red grid that centers a 35x35 delete icon,
 * whose binding-context changes go to a page handler.
 */
using Valtatia.Barcoding;
using FreshMvvm;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class CarcassDeliveryPage : BaseScannerPage
    {
        private DataTemplate CreateDeleteItemTemplate()
        {
            // The factory runs once per created item, so each item gets its own icon, grids and
            // handler subscription.
            return new DataTemplate(() =>
            {
                var deleteIcon = new Image { HeightRequest = 35, WidthRequest = 35, BackgroundColor = Color.Transparent };
                // Subscribed before any binding context is assigned, so the handler also sees the
                // first one.
                deleteIcon.BindingContextChanged += RightImageDeleteItem_BindingContextChanged;

                deleteIcon.SetValue(Grid.ColumnProperty, 0);
                deleteIcon.SetValue(Grid.RowProperty, 0);
                deleteIcon.StyleId = "rightImageDeleteItem";
                deleteIcon.Source = ImageSource.FromFile("Delete.png");

                var deleteButton = new Grid { Children = { deleteIcon }, VerticalOptions = LayoutOptions.Center, HorizontalOptions = LayoutOptions.Center };
                // The outer grid fills the cell to show the colour, while the inner grid keeps the
                // icon centred.
                return new Grid { BackgroundColor = Color.FromHex("#dc595f"), VerticalOptions = LayoutOptions.Fill, HorizontalOptions = LayoutOptions.Fill, Children = { deleteButton } };
            });
        }
    }
}
