/*
 * Builds a data template for a header row that labels ordered quantity, type and received quantity
 * in three equal columns on the shared header background colour.
 */
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Modals;
using FreshMvvm;
using System;
using Plugin.Settings;
using Syncfusion.XForms.Buttons;
using Xamarin.Essentials;
using Valtatia.PCS.Mobile.Controls;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        DataTemplate LoadDataTemplate()
        {
            // The factory runs each time the template creates content, so every use gets its own
            // grid and labels.
            return new DataTemplate(() =>
            {
                // The three star columns split the width equally, the single auto row takes the
                // label height, and the bottom padding of 10 spaces the header from what follows.
                var grid = new Grid
                {
                    BackgroundColor = (Color)Application.Current.Resources["GridHeaderColor"],
                    Padding = new Thickness(5, 0, 5, 10),
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star }
                    },
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto }
                    }
                };

                // The arguments are column then row, so the three labels fill columns 0, 1 and 2
                // of row 0.
                grid.Children.Add(new Label { Text = "Or'd Qty", Style = (Style)Application.Current.Resources["LabelBoldStyle"], VerticalTextAlignment = TextAlignment.Start }, 0, 0);
                grid.Children.Add(new Label { Text = "Type", Style = (Style)Application.Current.Resources["LabelBoldStyle"], VerticalTextAlignment = TextAlignment.Start }, 1, 0);
                grid.Children.Add(new Label { Text = "Rec'd Qty", Style = (Style)Application.Current.Resources["LabelBoldStyle"], VerticalTextAlignment = TextAlignment.Start }, 2, 0);
                // The outer grid has no row or column definitions, so the header grid fills its
                // one cell.
                return new Grid { Children = { grid } };
            });
        }
    }
}
