using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Modals;
using Newtonsoft.Json;
using Syncfusion.ListView.XForms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class SupplierBarcodeAssociationPage : BaseScannerPage
    {
        private DataTemplate CreateHeaderTemplate()
        {
            // The factory runs each time the list needs a header, so every header gets its own
            // grid and labels.
            return new DataTemplate(() =>
            {
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)FindStaticResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10),
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto }
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star }
                    }
                };

                var barcodeLabel = new Label { Text = "Barcode" };
                ApplyHeaderLabelLayout(barcodeLabel, 0);
                headerGrid.Children.Add(barcodeLabel);

                var supplierLabel = new Label { Text = "Supplier" };
                ApplyHeaderLabelLayout(supplierLabel, 1);
                headerGrid.Children.Add(supplierLabel);

                var productCodeLabel = new Label();
                // The third caption is bound rather than fixed, so it follows the header's binding
                // context and shows the current product code.
                productCodeLabel.SetBinding(Label.TextProperty, new Binding("ProductCodeText"));
                ApplyHeaderLabelLayout(productCodeLabel, 2);
                headerGrid.Children.Add(productCodeLabel);

                return headerGrid;
            });
        }

        private void ApplyHeaderLabelLayout(Label label, int column)
        {
            label.Style = (Style)FindStaticResource("LabelBoldStyle");
            // The font size set here is assigned after the style, so it takes precedence over any
            // font size in that style.
            label.FontSize = Device.GetNamedSize(NamedSize.Small, typeof(Label));
            label.VerticalTextAlignment = TextAlignment.Center;
            Grid.SetColumn(label, column);
        }

        /// <summary>
        /// Looks in the page's own resources first, so a page-level entry overrides the
        /// application-wide one with the same key. If neither has the key, the application
        /// dictionary indexer throws rather than returning null.
        /// </summary>
        private object FindStaticResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;

            return Application.Current.Resources[key];
        }
    }
}
