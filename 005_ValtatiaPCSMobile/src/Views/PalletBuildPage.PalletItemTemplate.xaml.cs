/*
 * Builds the per-item row template for the pallet list: a grid of four equal-width columns whose
 * top row shows an item's serial number, product code, transaction date and weight, each bound by
 * property name to the item shown.
 */
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.Xamarin.HardwareBarcode;
using Plugin.Settings;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using ZXing.Net.Mobile.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PalletBuildPage : BasePalletBuildPage
    {
        /// <summary>
        /// Static, so it depends on no page state and can be called before the page is set up.
        /// </summary>
        private static DataTemplate CreatePalletItemTemplate()
        {
            // Xamarin.Forms runs this factory once for each row it realises, so every item gets
            // its own grid and labels rather than sharing one.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // The first row is fixed at 25 units, and each label centres its text vertically
                // within it.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                // Four star columns split the width equally; the column indices 0 to 3 below must
                // stay within these four.
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var serialLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                serialLabel.SetBinding(Label.TextProperty, "ProductSerialNo");
                Grid.SetRow(serialLabel, 0);
                Grid.SetColumn(serialLabel, 0);
                grid.Children.Add(serialLabel);

                var codeLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                codeLabel.SetBinding(Label.TextProperty, "ProductCode");
                Grid.SetRow(codeLabel, 0);
                Grid.SetColumn(codeLabel, 1);
                grid.Children.Add(codeLabel);

                var dateLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                dateLabel.SetBinding(Label.TextProperty, "TransactionDate", stringFormat: "{0:dd/MM/yyyy}");
                Grid.SetRow(dateLabel, 0);
                Grid.SetColumn(dateLabel, 2);
                grid.Children.Add(dateLabel);

                var weightLabel = new Label { VerticalTextAlignment = TextAlignment.Center };
                // F3 always prints three decimals, so a weight of 12.5 shows as "12.500 kg".
                weightLabel.SetBinding(Label.TextProperty, "ProductWeight", stringFormat: "{0:F3} kg");
                Grid.SetRow(weightLabel, 0);
                Grid.SetColumn(weightLabel, 3);
                grid.Children.Add(weightLabel);

                return grid;
            });
        }
    }
}
