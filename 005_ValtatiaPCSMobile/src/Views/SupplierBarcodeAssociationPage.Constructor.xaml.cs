/*
 * Builds the list item layout in code once the XAML has loaded. Each item becomes a two-row grid:
 * product code and EAN sit side by side above a bold description, and a converter picks the grid's
 * background. It then gives a second list a fixed item size and spacing.
 */
using System;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SupplierBarcodeAssociationPage : BaseScannerPage
    {
        public SupplierBarcodeAssociationPage()
        {
            // Must run first, because it creates the named controls and page resources that
            // lvItems, Resources and productBarcodeList below rely on.
            InitializeComponent();

            // The factory runs once for each item the list shows, so every item gets its own grid
            // and labels bound to that item.
            lvItems.ItemTemplate = new DataTemplate(() =>
            {
                Grid frame = new Grid
                {
                    Padding = new Thickness(10, 0, 10, 10),
                    RowSpacing = 1,
                    RowDefinitions =
                    {
                        new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") },
                        new RowDefinition() { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") },
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("0.5*") },
                        new ColumnDefinition() { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("0.5*") }
                    }
                };

                // Path "." passes the whole item to the converter, and lvItems is passed as the
                // parameter so the converter has the list as well as the item.
                frame.SetBinding(BackgroundColorProperty, new Binding { Path = ".", Converter = (IValueConverter)Resources["indexToColorConverter"], ConverterParameter = lvItems });

                Label productCodeLable = new Label { };
                productCodeLable.SetBinding(Label.TextProperty, new Binding { Path = "ProductCode" });
                productCodeLable.SetValue(Grid.RowProperty, 0);
                productCodeLable.SetValue(Grid.ColumnProperty, 0);
                frame.Children.Add(productCodeLable);

                Label productEanLabel = new Label { };
                productEanLabel.SetBinding(Label.TextProperty, new Binding { Path = "ProductEANBarcode" });
                productEanLabel.SetValue(Grid.RowProperty, 0);
                productEanLabel.SetValue(Grid.ColumnProperty, 1);
                frame.Children.Add(productEanLabel);
                

                Label productDescriptionLabel = new Label { };
                productDescriptionLabel.SetBinding(Label.TextProperty, new Binding { Path = "ProductDescription" });
                productDescriptionLabel.Style = (Style)FindStaticResource("LabelBoldStyle");
                productDescriptionLabel.SetValue(Grid.RowProperty, 1);
                // Spanning both columns lets the description use the full width under code and
                // EAN.
                productDescriptionLabel.SetValue(Grid.ColumnSpanProperty, 2);
                frame.Children.Add(productDescriptionLabel);

                return frame;
            });
            // This sets productBarcodeList, a separate list from lvItems, to a fixed item size of
            // 60.
            productBarcodeList.ItemSize = 60;
            // Thickness order is left, top, right, bottom, so each item gets 2 units of space
            // above it only.
            productBarcodeList.ItemSpacing = new Thickness(0, 2, 0, 0);  
        }

    }
}
