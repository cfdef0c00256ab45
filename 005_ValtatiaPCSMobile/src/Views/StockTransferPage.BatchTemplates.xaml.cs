/*
 * Builds, in code, the two Xamarin.Forms templates for a list of stock transfer batches: a header
 * row and a row per batch. Each is a one-row grid with two equal columns, dispatch time on the
 * left and note on the right. The header and item templates must keep the same column layout and
 * padding so their cells line up. Header colour and label style are looked up by key in the
 * application resources each time a header is built.
 */
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        private DataTemplate CreateBatchHeaderTemplate()
        {
            // The lambda runs each time the list needs a header, so every call builds new controls
            // and none are shared.
            return new DataTemplate(() =>
            {
                // Padding of 5 left, 0 top, 5 right and 10 bottom matches the item template, so
                // the header cells sit over the batch cells.
                Grid grid = new Grid() { BackgroundColor = (Color)Application.Current.Resources["GridHeaderColor"], Padding = new Thickness(5,0,5,10) };
                // The single "Auto" row takes the height of its taller label; the two "*" columns
                // each get half the width.
                grid.RowDefinitions.Add(new RowDefinition { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });

                Label labelDispatchTime = new Label { Text = "Dispatch Time", Style = (Style)Application.Current.Resources["LabelBoldStyle"], VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center") };
                grid.Children.Add(labelDispatchTime, 0, 0);
                Label labelNote = new Label { Text = "Note", Style = (Style)Application.Current.Resources["LabelBoldStyle"], VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center") };
                // The Note header hides through the bound "IsCyreBex" flag, so it must match the
                // item template's Note column; the header cell binds against whatever binding
                // context the list gives the header, not a batch.
                labelNote.SetBinding(Label.IsVisibleProperty, "IsCyreBex");
                grid.Children.Add(labelNote, 1, 0);

                return grid;
            });
        }

        private DataTemplate CreateBatchItemTemplate()
        {
            // Each call builds a fresh grid whose bindings resolve against the batch object the
            // list assigns as binding context.
            return new DataTemplate(() =>
            {
                Grid grid = new Grid { Padding = new Thickness(5, 0, 5, 10), RowSpacing = 1 };
                grid.RowDefinitions.Add(new RowDefinition { Height = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("Auto") });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = (GridLength)new GridLengthTypeConverter().ConvertFromInvariantString("*") });

                Label labelDispatchTime = new Label { VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center") };
                // The format string shows the transfer date as two-digit day, month and year, then
                // 24-hour hours and minutes.
                labelDispatchTime.SetBinding(Label.TextProperty, new Binding("StockTransferDate", BindingMode.Default, null, null, "{0:dd/MM/yy HH:mm}"));
                grid.Children.Add(labelDispatchTime, 0, 0);
                Label labelNote = new Label { VerticalTextAlignment = (TextAlignment)new TextAlignmentConverter().ConvertFromInvariantString("Center") };
                labelNote.SetBinding(Label.TextProperty, "StockTransferBatchNote");
                // This uses the same flag as the header's Note label, so the column's title and
                // its values show or hide together.
                labelNote.SetBinding(Label.IsVisibleProperty, "IsCyreBex");
                grid.Children.Add(labelNote, 1, 0);

                return grid;
            });
        }
    }
}
