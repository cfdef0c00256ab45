/*
 * Builds the add-product popup of the create-order page in code, as a grid of labelled type,
 * quantity and weight inputs above a Cancel/Done button row. All inputs bind by property name to
 * whatever binding context the returned layout inherits, and the weight row and the whole popup
 * show or hide through boolean bindings. Focus on the inputs is routed to the page's
 * select-on-focus handler, and Cancel calls the view model's ExitOverlay, which requires the
 * page's BindingContext to be an OrderItemViewModel.
 */
using Valtatia.AndroidUpdate;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class CreateOrderPage : BaseScannerPage
    {
        public CreateOrderPage()
        {
            InitializeComponent();
            this.Title = "Create Order";

        }

        private void SelectEntry_Focused(object sender, FocusEventArgs e)
        {
            // The work is queued to the UI thread rather than run inside the focus event itself.
            Device.BeginInvokeOnMainThread(() =>
            {
                // The Picker also subscribes to this handler, but it is not an Entry, so for it
                // nothing changes and the handler stays attached.
                if (!(sender is Entry view))
                    return;
                // A null Text counts as length 0; for "12", both the cursor position and the
                // selection length become 2.
                var length = view.Text?.Length ?? 0;
                view.CursorPosition = length;
                view.SelectionLength = length;
                // Unsubscribing makes this run on the first focus of each Entry only.
                view.Focused -= SelectEntry_Focused;
            });
        }

        private async void BtnCancel_Clicked(object sender, EventArgs e)
        {
            // The cast throws if BindingContext is not an OrderItemViewModel.
            await ((OrderItemViewModel)BindingContext).ExitOverlay(false);
        }

        private sealed partial class AddProductTemplate
        {
            internal object LoadDataTemplate()
            {
                // Three equal star rows hold type, quantity and weight; column 0 is fixed at 90
                // units for labels and column 1 takes the rest.
                var detailsGrid = new Grid { Padding = new Thickness(5, 0, 5, 5) };
                detailsGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
                detailsGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
                detailsGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
                detailsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                detailsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var lblType = new Label
                {
                    Text = "Item Type:",
                    Style = FindStyle("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                detailsGrid.Children.Add(lblType, 0, 0);

                var pckType = new Picker
                {
                    ItemDisplayBinding = new Binding("DisplayText"),
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 150
                };
                // Both bindings use the inherited BindingContext, so the picker lists
                // OrderItemTypes and writes the choice back to OrderItemType.
                pckType.SetBinding(Picker.SelectedItemProperty, "OrderItemType");
                pckType.SetBinding(Picker.ItemsSourceProperty, "OrderItemTypes");
                pckType.Focused += root.SelectEntry_Focused;
                detailsGrid.Children.Add(pckType, 1, 0);

                var lblQty = new Label
                {
                    Text = "Enter Quantity:",
                    Style = FindStyle("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                detailsGrid.Children.Add(lblQty, 0, 1);

                var txtQty = new Entry
                {
                    Placeholder = "Qty...",
                    Keyboard = Keyboard.Numeric,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 150
                };
                txtQty.SetBinding(Entry.TextProperty, "OrderItemQty");
                txtQty.Focused += root.SelectEntry_Focused;
                detailsGrid.Children.Add(txtQty, 1, 1);

                var lblWeight = new Label
                {
                    Text = "Enter Weight:",
                    Style = FindStyle("LabelBoldStyle"),
                    VerticalTextAlignment = TextAlignment.Center
                };
                // The weight label and its entry share the IsWeightBased binding, so the whole
                // third row hides together.
                lblWeight.SetBinding(VisualElement.IsVisibleProperty, "IsWeightBased");
                detailsGrid.Children.Add(lblWeight, 0, 2);

                var txtWeight = new Entry
                {
                    Placeholder = "Weight...",
                    Keyboard = Keyboard.Numeric,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 150
                };
                // The binding path is spelled OrderItemQWeight and must match the view model
                // property exactly, or the entry stays empty without an error.
                txtWeight.SetBinding(Entry.TextProperty, "OrderItemQWeight");
                txtWeight.SetBinding(VisualElement.IsVisibleProperty, "IsWeightBased");
                txtWeight.Focused += root.SelectEntry_Focused;
                detailsGrid.Children.Add(txtWeight, 1, 2);

                var buttonsGrid = new Grid { Padding = new Thickness(5, 10, 5, 5) };
                buttonsGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Star });
                buttonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });
                buttonsGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var btnCancel = new Button { Text = "Cancel" };
                btnCancel.Clicked += root.BtnCancel_Clicked;
                buttonsGrid.Children.Add(btnCancel, 0, 0);

                var btnDone = new Button { Text = "Done" };
                // Done runs AddProductCommand through binding, while Cancel goes through the
                // page's click handler.
                btnDone.SetBinding(Button.CommandProperty, "AddProductCommand");
                buttonsGrid.Children.Add(btnDone, 1, 0);

                var popupContent = new StackLayout();
                // This binding shows or hides the grids and buttons as one unit; the outer
                // container stays in place either way.
                popupContent.SetBinding(VisualElement.IsVisibleProperty, "IsPopupAddProduct");
                popupContent.Children.Add(detailsGrid);
                popupContent.Children.Add(buttonsGrid);

                var container = new StackLayout
                {
                    VerticalOptions = LayoutOptions.FillAndExpand,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };
                container.Children.Add(popupContent);
                return container;
            }

            private Style FindStyle(string key)
            {
                // Page resources are checked first, so a page style overrides an application style
                // with the same key.
                if (root.Resources != null && root.Resources.TryGetValue(key, out var pageValue))
                    return (Style)pageValue;
                // A key found in neither dictionary makes the Application indexer throw, and a
                // non-Style value makes the cast throw.
                return (Style)Application.Current.Resources[key];
            }
        }
    }
}
