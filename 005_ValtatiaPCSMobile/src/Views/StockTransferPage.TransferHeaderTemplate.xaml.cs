/*
 * Builds the column header for the stock transfer list as one grid holding two caption rows,
 * switched by bindings on IsVisionCustom. A helper turns a caption array into a row of equal-width
 * bold labels, with colours and styles looked up in page resources before application resources.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        private object LoadTransferHeaderTemplate()
        {
            // Neither header gets a row or column, so both sit in the same cell and overlap, and
            // their visibility bindings decide which shows.
            var root = new Grid();

            var standardHeader = CreateHeaderGrid(new[] { "Location", "Serial", "Time", "Qty", "Wgt" });
            // No binding source is set, so this resolves against the inherited BindingContext,
            // passing the flag through the notConvert resource.
            standardHeader.SetBinding(VisualElement.IsVisibleProperty,
                new Binding("IsVisionCustom", converter: (IValueConverter)FindStaticResource("notConvert")));
            root.Children.Add(standardHeader);

            var customHeader = CreateHeaderGrid(new[] { "Location", "Serial", "Time", "Qty" });
            customHeader.SetBinding(VisualElement.IsVisibleProperty, new Binding("IsVisionCustom"));
            root.Children.Add(customHeader);

            return root;
        }

        private Grid CreateHeaderGrid(string[] captions)
        {
            var grid = new Grid
            {
                BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                Padding = new Thickness(5, 0, 5, 10)
            };
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            // Each caption gets one 1* column, so four captions split the width into quarters and
            // five into fifths.
            for (int column = 0; column < captions.Length; column++)
            {
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            }

            for (int column = 0; column < captions.Length; column++)
            {
                var label = new Label
                {
                    Text = captions[column],
                    Style = (Style)FindStaticResource("LabelBoldStyle"),
                    VerticalOptions = LayoutOptions.Start,
                    HorizontalOptions = LayoutOptions.Start
                };
                Grid.SetColumn(label, column);
                grid.Children.Add(label);
            }

            return grid;
        }

        private object FindStaticResource(string key)
        {
            // A key missing from the page falls through to the application dictionary's indexer.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            return Application.Current.Resources[key];
        }
    }
}
