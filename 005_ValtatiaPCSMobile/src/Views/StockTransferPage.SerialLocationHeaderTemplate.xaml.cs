/*
 * Builds in code the column header for a location and serial list on the stock transfer page. The
 * header is four equal columns of bold labels on a header-coloured grid, wrapped in an outer grid.
 * The template factory calls the label helper once per column, and both get their styling through
 * the resource lookup, which checks page resources, then application resources, and throws if
 * neither has the key.
 */
using Valtatia.Common;
using Valtatia.PCS.Mobile.Custom_Classes;
using Newtonsoft.Json;
using Plugin.SimpleAudioPlayer;
using System;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        private DataTemplate CreateSerialHeaderTemplate()
        {
            // The lambda runs each time the template is instantiated, so every header gets its own
            // views, and a missing resource fails then rather than when this method returns.
            return new DataTemplate(() =>
            {
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindPageResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };

                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Four star columns split the width evenly, one quarter per label.
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                headerGrid.Children.Add(CreateHeaderLabel("Location", 0));
                headerGrid.Children.Add(CreateHeaderLabel("Serial", 1));
                headerGrid.Children.Add(CreateHeaderLabel("Qty", 2));
                headerGrid.Children.Add(CreateHeaderLabel("Wgt", 3));

                var container = new Grid();
                container.Children.Add(headerGrid);
                return container;
            });
        }

        private Label CreateHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)FindPageResource("LabelBoldStyle"),
                VerticalOptions = LayoutOptions.Start,
                HorizontalOptions = LayoutOptions.Start
            };
            // The column indexes 0 to 3 passed by the caller match the four column definitions.
            Grid.SetColumn(label, column);
            return label;
        }

        private object FindPageResource(string key)
        {
            // Page resources are checked first, so a page key hides an application key with the
            // same name.
            if (Resources != null && Resources.TryGetValue(key, out object value))
                return value;
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;
            throw new ArgumentException($"Resource '{key}' was not found.", nameof(key));
        }
    }
}
