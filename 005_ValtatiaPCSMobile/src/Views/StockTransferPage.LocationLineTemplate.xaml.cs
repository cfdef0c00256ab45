/*
 * Builds, in code, the item template for stock transfer lines. Each item becomes an outer grid
 * around a three-row grid: a styled divider, a row of four labels bound to the line's location,
 * transaction, quantity and weight, and a row holding the product description. The constructor
 * only loads the XAML-compiled layout. CreateBoundLabel places and binds each label in the
 * template.
 */
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using Syncfusion.XForms.PopupLayout;
using Valtatia.Xamarin.HardwareBarcode;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Valtatia.PCS.Mobile.Custom_Classes;
using Newtonsoft.Json;
using Valtatia.Barcoding;
using Syncfusion.SfDataGrid.XForms;

namespace Valtatia.PCS.Mobile.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class StockTransferPage : BaseStockTransferPage
    {
        public StockTransferPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The factory lambda runs once for each view the template creates, so every item gets its
        /// own grids and labels. Each label's binding resolves against the item that becomes the
        /// view's BindingContext.
        /// </summary>
        private DataTemplate CreateTransferLineTemplate()
        {
            return new DataTemplate(() =>
            {
                var outerGrid = new Grid();

                var lineGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Row heights: 2 units for the divider, a fixed 25 for the detail labels, and Auto
                // for the description so that row sizes to its text.
                lineGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                lineGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                lineGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                lineGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                object dividerStyle;
                // The style is looked up in the page's resources first and then in the
                // application's. If neither has it, dividerStyle stays null, the as cast yields
                // null, and the divider keeps the default label style.
                if (!Resources.TryGetValue("LabelDividerStyle", out dividerStyle) && Application.Current != null)
                {
                    Application.Current.Resources.TryGetValue("LabelDividerStyle", out dividerStyle);
                }

                var divider = new Label { Style = dividerStyle as Style };
                Grid.SetRow(divider, 0);
                Grid.SetColumn(divider, 0);
                lineGrid.Children.Add(divider);

                var detailGrid = new Grid();
                Grid.SetRow(detailGrid, 1);
                Grid.SetColumn(detailGrid, 0);
                detailGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                // Four equal star columns give each detail label a quarter of the width; the
                // column indexes 0 to 3 passed below must match them.
                detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                detailGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                detailGrid.Children.Add(CreateBoundLabel("StocktakeLocation", 0));
                detailGrid.Children.Add(CreateBoundLabel("TransactionID", 1));
                detailGrid.Children.Add(CreateBoundLabel("StockTransferQuantity", 2));
                detailGrid.Children.Add(CreateBoundLabel("StockTransferWeight", 3));
                lineGrid.Children.Add(detailGrid);

                var descriptionGrid = new Grid();
                Grid.SetRow(descriptionGrid, 2);
                Grid.SetColumn(descriptionGrid, 0);
                descriptionGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                descriptionGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                descriptionGrid.Children.Add(CreateBoundLabel("ProductDescription", 0));
                lineGrid.Children.Add(descriptionGrid);

                outerGrid.Children.Add(lineGrid);
                return outerGrid;
            });
        }

        /// <summary>
        /// Binds Text to the given property path and always places the label in row 0, so the
        /// target grid needs at least one row; column selects its cell.
        /// </summary>
        private static Label CreateBoundLabel(string path, int column)
        {
            var label = new Label { VerticalTextAlignment = TextAlignment.Center };
            label.SetBinding(Label.TextProperty, path);
            Grid.SetRow(label, 0);
            Grid.SetColumn(label, column);
            return label;
        }
    }
}
