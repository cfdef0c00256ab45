/*
 * Builds, in code, the header and item data templates for a file list on the order picking page.
 * Each is a padded grid whose colors and styles are looked up by key, first in the page's
 * resources and then in the application's. The item template binds a label to each item's FileName
 * and puts a thin divider row above it.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        private DataTemplate CreateFileHeaderTemplate()
        {
            // The factory runs for each created view, so every header gets its own grid and label.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    BackgroundColor = GetTemplateResource<Color>("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var fileLabel = new Label
                {
                    Text = "File",
                    Style = GetTemplateResource<Style>("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(fileLabel, 0);
                grid.Children.Add(fileLabel);

                return grid;
            });
        }

        private DataTemplate CreateFileItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // The 2-unit first row holds the divider, and the auto row sizes to the file name.
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

                var divider = new Label
                {
                    Style = GetTemplateResource<Style>("LabelDividerStyle")
                };
                Grid.SetRow(divider, 0);
                grid.Children.Add(divider);

                var fileNameLabel = new Label
                {
                    VerticalTextAlignment = TextAlignment.Center
                };
                // The binding resolves against each item's BindingContext, so items need a
                // FileName property.
                fileNameLabel.SetBinding(Label.TextProperty, new Binding("FileName"));
                Grid.SetRow(fileNameLabel, 1);
                grid.Children.Add(fileNameLabel);

                return grid;
            });
        }

        /// <summary>
        /// Page resources win over application resources. A key found in neither yields default(T),
        /// such as null for a Style, and a found value of another type makes the cast throw.
        /// </summary>
        private T GetTemplateResource<T>(string key)
        {
            object value;
            if (Resources != null && Resources.TryGetValue(key, out value))
                return (T)value;
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return (T)value;
            return default(T);
        }
    }
}
