/*
 * Builds, in code, the data template for each purchase order detail row. Each row is a thin
 * divider, then a fixed-height row of five equal quantity, type and weight columns, then an
 * auto-height product row with a 90-unit code column and a description that fills the rest. Every
 * text label binds its text to a property of the row's item and its colour to RowColour, so the
 * item sets both content and colour.
 */
using System.Diagnostics.CodeAnalysis;
using Acr.UserDialogs;
using Valtatia.Barcoding;
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Modals;
using FreshMvvm;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    [SuppressMessage("ReSharper", "RedundantExtendsListEntry")]
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        private DataTemplate CreateOrderDetailItemTemplate()
        {
            // The lambda builds a new control tree on each call, so no controls are shared between
            // rows.
            return new DataTemplate(() =>
            {
                var content = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // Row heights are 2 units for the divider, 25 for the quantity line, and auto for
                // the product line, which may wrap.
                content.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                content.RowDefinitions.Add(new RowDefinition { Height = new GridLength(25) });
                content.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                content.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                // If the key is found in neither resource dictionary, Style is null and the
                // divider keeps the default label look.
                var divider = new Label { Style = FindStyle("LabelDividerStyle") };
                Grid.SetRow(divider, 0);
                Grid.SetColumn(divider, 0);
                content.Children.Add(divider);

                var quantities = new Grid();
                Grid.SetRow(quantities, 1);
                Grid.SetColumn(quantities, 0);
                quantities.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                for (var column = 0; column < 5; column++)
                {
                    quantities.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                }
                // F0 shows 12.4 as "12", F1 below shows 7.26 as "7.3", and F3 shows 1.5 as
                // "1.500". A null format uses the value's plain text.
                quantities.Children.Add(CreateDetailLabel("OrderDetailQty", "{0:F0}", 0));
                quantities.Children.Add(CreateDetailLabel("OrderDetailItemType", null, 1));
                quantities.Children.Add(CreateDetailLabel("OrderDetailWeightBase", null, 2));
                quantities.Children.Add(CreateDetailLabel("OrderDetailQtyReceived", "{0:F1}", 3));
                quantities.Children.Add(CreateDetailLabel("OrderDetailQtyWeightReceived", "{0:F3}", 4));
                content.Children.Add(quantities);

                var product = new Grid();
                Grid.SetRow(product, 2);
                Grid.SetColumn(product, 0);
                product.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                product.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                product.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                product.Children.Add(CreateDetailLabel("ProductCode", null, 0));
                product.Children.Add(CreateDetailLabel("ProductDescription", null, 1));
                content.Children.Add(product);

                var root = new Grid();
                root.Children.Add(content);
                return root;
            });
        }

        /// <summary>
        /// Every label goes in row 0 and only the column varies, so the parent grid needs one row
        /// and enough columns for each index used.
        /// </summary>
        private static Label CreateDetailLabel(string path, string stringFormat, int column)
        {
            var label = new Label { VerticalTextAlignment = TextAlignment.Center };
            label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
            label.SetBinding(Label.TextColorProperty, new Binding("RowColour"));
            Grid.SetRow(label, 0);
            Grid.SetColumn(label, column);
            return label;
        }

        /// <summary>
        /// Page resources are searched before application resources, so a page-level entry with the
        /// same key wins. A value that is not a Style gives null.
        /// </summary>
        private Style FindStyle(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value as Style;
            }
            if (Application.Current?.Resources != null && Application.Current.Resources.TryGetValue(key, out value))
            {
                return value as Style;
            }
            return null;
        }
    }
}
