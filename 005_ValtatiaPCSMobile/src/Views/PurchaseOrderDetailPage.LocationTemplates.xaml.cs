/*
 * Builds Xamarin.Forms data templates for a location column on this page: a header cell titled
 * "Location" and an item cell bound to PalletLocationDescription. Both templates fetch colours and
 * styles through FindPageResource, which checks the page's own resources before the
 * application-wide dictionary.
 */
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Custom_Classes;
using Syncfusion.SfDataGrid.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Xamarin.Forms.Xaml.Diagnostics;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        private DataTemplate CreateLocationHeaderTemplate()
        {
            // The factory lambda runs whenever a header view is needed, so each call builds a
            // fresh Grid instead of sharing one instance.
            return new DataTemplate(() =>
            {
                // The cast fails if the found resource is not a Color.
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };
                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var locationLabel = new Label
                {
                    Text = "Location",
                    Style = (Style)FindPageResource("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(locationLabel, 0);
                headerGrid.Children.Add(locationLabel);

                return headerGrid;
            });
        }

        private DataTemplate CreateLocationItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var itemGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // The first row is fixed at 25 units for the location text; the second Auto row
                // has no children here, so it takes no height.
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var locationLabel = new Label
                {
                    VerticalTextAlignment = TextAlignment.Center
                };
                // The path is resolved against each row's BindingContext, so the label shows that
                // row's location.
                locationLabel.SetBinding(Label.TextProperty, "PalletLocationDescription");
                Grid.SetRow(locationLabel, 0);
                Grid.SetColumn(locationLabel, 0);
                itemGrid.Children.Add(locationLabel);

                return itemGrid;
            });
        }

        private object FindPageResource(string key)
        {
            // Page-level entries win; if the key is not found there, the application dictionary
            // indexer is used and throws when the key is absent.
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }

            return Application.Current.Resources[key];
        }
    }
}
