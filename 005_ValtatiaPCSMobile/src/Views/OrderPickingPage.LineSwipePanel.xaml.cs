/*
 * Builds a pair of tappable action panels in code: a blue edit panel and a red clear panel, each
 * showing a centered 35x35 icon. Both panels send taps to commands found on the binding context of
 * lvOrderDetailItems2. Each passes that same control as the command parameter, so the work happens
 * in the view model rather than in this page.
 */
using Xamarin.Forms;
namespace Valtatia.PCS.Mobile.Views
{
    public partial class OrderPickingPage : BaseOrderPickingPage
    {
        #region + Events
        /// <summary>
        /// A fresh tree of views is created on every call, so no instance is shared between
        /// callers; the grid is returned typed as object.
        /// </summary>
        private object LoadDataTemplate()
        {
            Grid grid = new Grid();

            // Two fixed 80-unit columns, one per panel: column 0 holds edit and column 1 holds
            // clear, so another panel would need another column here.
            for (var i = 0; i < 2; i++)
            {
                ColumnDefinition columnDef = new ColumnDefinition();
                columnDef.Width = 80;

                grid.ColumnDefinitions.Add(columnDef);
            }

            #region Edit
            Grid editGrid = new Grid()
            {
                BackgroundColor = Color.FromHex("#009EDA"),
                HorizontalOptions = LayoutOptions.Fill,
                VerticalOptions = LayoutOptions.Fill,
            };
            Grid.SetColumn(editGrid, 0);

            TapGestureRecognizer editTapGestureRecognizer = new TapGestureRecognizer();
            // The path goes through the list's BindingContext, so the tap has no command until
            // that context is set and exposes EditOrderDetailCommand.
            editTapGestureRecognizer.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.EditOrderDetailCommand", source: lvOrderDetailItems2));
            // Path "." binds the parameter to the list control itself, not to a row item.
            editTapGestureRecognizer.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvOrderDetailItems2));
            editGrid.GestureRecognizers.Add(editTapGestureRecognizer);

            // The inner grid is centered so the icon stays in the middle while the colored outer
            // grid fills its whole column.
            Grid editGridInner = new Grid()
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center
            };

            Image editImageIcon = new Image()
            {
                HeightRequest = 35,
                WidthRequest = 35,
                BackgroundColor = Color.Transparent,
                Source = "Edit128.png",
            };
            Grid.SetColumn(editImageIcon, 0);
            Grid.SetRow(editImageIcon, 0);

            editGridInner.Children.Add(editImageIcon);
            editGrid.Children.Add(editGridInner);
            grid.Children.Add(editGrid);
            #endregion

            #region Clear
            Grid clearGrid = new Grid()
            {
                BackgroundColor = Color.FromHex("#DC5960"),
                HorizontalOptions = LayoutOptions.Fill,
                VerticalOptions = LayoutOptions.Fill,
            };
            Grid.SetColumn(clearGrid, 1);

            TapGestureRecognizer clearTapGestureRecognizer = new TapGestureRecognizer();
            // Same wiring as the edit panel, but it targets ClearCommand on the same binding
            // context.
            clearTapGestureRecognizer.SetBinding(TapGestureRecognizer.CommandProperty, new Binding("BindingContext.ClearCommand", source: lvOrderDetailItems2));
            clearTapGestureRecognizer.SetBinding(TapGestureRecognizer.CommandParameterProperty, new Binding(".", source: lvOrderDetailItems2));

            clearGrid.GestureRecognizers.Add(clearTapGestureRecognizer);

            Grid clearGridInner = new Grid()
            {
                VerticalOptions = LayoutOptions.Center,
                HorizontalOptions = LayoutOptions.Center,
            };

            Image clearImageIcon = new Image()
            {
                HeightRequest = 35,
                WidthRequest = 35,
                BackgroundColor = Color.Transparent,
                Source = "SpreadsheetEmptyRefresh64.png",
            };
            Grid.SetColumn(clearImageIcon, 0);
            Grid.SetRow(clearImageIcon, 0);

            clearGridInner.Children.Add(clearImageIcon);
            clearGrid.Children.Add(clearGridInner);
            grid.Children.Add(clearGrid);
            #endregion
            return grid;
        }
        #endregion
    }
}
