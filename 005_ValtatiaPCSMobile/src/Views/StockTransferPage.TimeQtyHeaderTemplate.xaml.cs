/*
 * Builds the page and a header row for a three-column time, quantity and SO list. The constructor
 * loads the XAML layout and sets Android to resize the window when the keyboard opens.
 * CreateTimeQtyHeaderTemplate returns a template that builds the header grid, using
 * CreateHeaderLabel for each column. Colours and styles come from GetStaticResource, which checks
 * the page's resources before the application's.
 */
using Valtatia.PCS.Mobile.Custom_Classes;
using Xamarin.Forms;
using Xamarin.Forms.PlatformConfiguration.AndroidSpecific;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        public StockTransferPage()
        {
            InitializeComponent();
            // This setting is made on App.Current, so it affects the whole application, not only
            // this page.
            App.Current.On<global::Xamarin.Forms.PlatformConfiguration.Android>().UseWindowSoftInputModeAdjust(global::Xamarin.Forms.PlatformConfiguration.AndroidSpecific.WindowSoftInputModeAdjust.Resize);
        }

        private DataTemplate CreateTimeQtyHeaderTemplate()
        {
            // The factory runs each time the template is used, so every header gets its own new
            // Grid and labels.
            return new DataTemplate(() =>
            {
                var header = new Grid
                {
                    BackgroundColor = (Color)GetStaticResource("GridHeaderColor"),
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

                header.Children.Add(CreateHeaderLabel("Time", 0));
                header.Children.Add(CreateHeaderLabel("Qty", 1));
                header.Children.Add(CreateHeaderLabel("SO", 2));

                var root = new Grid();
                root.Children.Add(header);
                return root;
            });
        }

        private Label CreateHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)GetStaticResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            // Columns 0 to 2 match the three equal-width star columns of the header.
            Grid.SetColumn(label, column);
            return label;
        }

        private object GetStaticResource(string key)
        {
            // A key defined on the page wins over the same key in the application resources.
            if (Resources != null && Resources.TryGetValue(key, out var value))
                return value;
            return App.Current.Resources[key];
        }
    }
}
