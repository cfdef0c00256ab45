/*
 * Builds, in code, the header and item templates for a batch list. The header shows bold "No" and
 * "Desc" labels, and each item row binds its labels to BatchNo and BatchDescription. Both
 * templates use a 100-unit first column and a star-sized second column, so header and rows line
 * up. Colours and styles are looked up through FindTemplateResource.
 */
using Xamarin.Forms;
using Application = Xamarin.Forms.Application;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        /// <summary>
        /// Page resources take priority over application resources with the same key. Null is
        /// returned when neither holds the key, so callers must cope with a missing value.
        /// </summary>
        private object FindTemplateResource(string key)
        {
            object value;
            if (Resources != null && Resources.TryGetValue(key, out value))
                return value;
            if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
                return value;
            return null;
        }

        private DataTemplate CreateBatchHeaderTemplate()
        {
            // The factory runs each time the template creates content, so every header gets its
            // own Grid and labels instead of sharing views.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10)
                };
                var headerColor = FindTemplateResource("GridHeaderColor");
                // A missing or non-Color resource skips this assignment and leaves the grid's
                // default background.
                if (headerColor is Color)
                    grid.BackgroundColor = (Color)headerColor;
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                // The as cast yields null when the resource is missing or is not a Style, and the
                // labels then keep their default appearance.
                var boldStyle = FindTemplateResource("LabelBoldStyle") as Style;

                var lblNo = new Label
                {
                    Text = "No",
                    Style = boldStyle,
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(lblNo, 0);
                grid.Children.Add(lblNo);

                var lblDesc = new Label
                {
                    Text = "Desc",
                    Style = boldStyle,
                    VerticalTextAlignment = TextAlignment.Center
                };
                Grid.SetColumn(lblDesc, 1);
                grid.Children.Add(lblDesc);

                return grid;
            });
        }

        private DataTemplate CreateBatchItemTemplate()
        {
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                // This Auto-sized second row holds no children in this template.
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var lblBatchNo = new Label { VerticalTextAlignment = TextAlignment.Center };
                // Bindings resolve against each row's BindingContext. An item without BatchNo or
                // BatchDescription properties leaves the label blank.
                lblBatchNo.SetBinding(Label.TextProperty, new Binding("BatchNo"));
                Grid.SetRow(lblBatchNo, 0);
                Grid.SetColumn(lblBatchNo, 0);
                grid.Children.Add(lblBatchNo);

                var lblBatchDescription = new Label { VerticalTextAlignment = TextAlignment.Center };
                lblBatchDescription.SetBinding(Label.TextProperty, new Binding("BatchDescription"));
                Grid.SetRow(lblBatchDescription, 0);
                Grid.SetColumn(lblBatchDescription, 1);
                grid.Children.Add(lblBatchDescription);

                return grid;
            });
        }
    }
}
