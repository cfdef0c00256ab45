/*
 * Builds in code the layout for one order item on the picking page: an outer three-row grid
 * holding a styled divider, a four-column row of quantity and weight labels, and a two-column
 * description row. Label text and colour come from bindings resolved against whatever binding
 * context the returned grid is given. The divider's style is looked up in page resources first,
 * then in application resources.
 */
using Acr.UserDialogs;
using Valtatia.Common;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using System.ComponentModel;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        private Grid LoadOrderItemTemplate()
        {
            var itemGrid = new Grid
            {
                Padding = new Thickness(5d, 0d, 5d, 10d),
                RowSpacing = 1d
            };
            // Row 0 is a fixed 2-unit strip for the divider, row 1 a fixed 25-unit quantity row,
            // and row 2 auto-sizes to fit the description text.
            itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2d) });
            itemGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25d) });
            itemGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            itemGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

            // If the key is not found, Style stays null and the divider keeps the default label
            // appearance.
            var dividerLabel = new Label { Style = FindTemplateStyle("LabelDividerStyle") };
            Grid.SetRow(dividerLabel, 0);
            Grid.SetColumn(dividerLabel, 0);
            itemGrid.Children.Add(dividerLabel);

            var quantityGrid = new Grid();
            Grid.SetRow(quantityGrid, 1);
            Grid.SetColumn(quantityGrid, 0);
            quantityGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            quantityGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            // The column arguments 0 to 3 must match the four equal star columns. "{0:F1}" shows a
            // quantity of 2.5 as "2.5", and "{0:F3}" shows a weight of 1.2 as "1.200".
            quantityGrid.Children.Add(CreateTemplateLabel("OrderItemType", null, 0));
            quantityGrid.Children.Add(CreateTemplateLabel("ItemQuantity", "{0:F1}", 1));
            quantityGrid.Children.Add(CreateTemplateLabel("OrderItemQuantity", "{0:F1}", 2));
            quantityGrid.Children.Add(CreateTemplateLabel("OrderItemWeight", "{0:F3}", 3));
            itemGrid.Children.Add(quantityGrid);

            var descriptionGrid = new Grid();
            Grid.SetRow(descriptionGrid, 2);
            Grid.SetColumn(descriptionGrid, 0);
            descriptionGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            // The first column is a fixed 90 units wide, and the order description takes the
            // remaining width.
            descriptionGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90d) });
            descriptionGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
            descriptionGrid.Children.Add(CreateTemplateLabel("Description", null, 0));
            var orderDescriptionLabel = CreateTemplateLabel("OrderDescription", null, 1);
            // Capping at four lines stops a long description from growing the auto-sized row
            // without limit.
            orderDescriptionLabel.MaxLines = 4;
            descriptionGrid.Children.Add(orderDescriptionLabel);
            itemGrid.Children.Add(descriptionGrid);

            return itemGrid;
        }

        /// <summary>
        /// Every label is placed in row 0 of its parent grid. Its text colour is bound to
        /// TextColour on the same binding context as its text, so each item can supply its own
        /// colour.
        /// </summary>
        private static Label CreateTemplateLabel(string path, string stringFormat, int column)
        {
            var label = new Label { VerticalTextAlignment = TextAlignment.Center };
            label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
            label.SetBinding(Label.TextColorProperty, new Binding("TextColour"));
            Grid.SetRow(label, 0);
            Grid.SetColumn(label, column);
            return label;
        }

        /// <summary>
        /// Page resources are checked before application resources, so a page key overrides an
        /// application key of the same name. A value found under the key that is not a Style yields
        /// null.
        /// </summary>
        private Style FindTemplateStyle(string key)
        {
            object value;
            if (Resources != null && Resources.TryGetValue(key, out value))
                return value as Style;
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
                return value as Style;
            return null;
        }
    }
}
