/*
 * Builds in code the popup content for the SMS order details page. It returns one layout holding
 * two panels, each shown or hidden by a bound boolean, so one template serves both adjusting the
 * validated quantity and weight and entering a product weight. Entries and the Update button bind
 * to properties and a command on the binding context. Focus, completion and click events go to
 * handler methods reached through root. Selected controls are registered by name in a name scope
 * attached to the returned layout.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;

namespace Valtatia.PCS.Mobile.Views {
    public partial class ValidateSMSOrderDetailsPage : BasePage {
        private sealed partial class PopupContentTemplate {
            internal object LoadDataTemplate() {
                // The outer layout has a fixed height of 200. Both panels are always added to it;
                // which ones show depends only on IsPopupUpdate and IsPopupProductWeight.
                var layout = new StackLayout {
                    VerticalOptions = LayoutOptions.FillAndExpand,
                    HeightRequest = 200d,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };

                // Adjust validated quantity / weight
                var updatePanel = new StackLayout();
                // This panel is visible only while the binding context's IsPopupUpdate is true.
                updatePanel.SetBinding(VisualElement.IsVisibleProperty, "IsPopupUpdate");

                // Row 0 is 70 high and holds the two captions. Row 1 is 50 high and holds the
                // entries and the button. Columns 0 and 1 are 90 wide each, and column 2 takes the
                // remaining width for the Update button.
                var updateGrid = new Grid { Padding = new Thickness(5d, 0d, 5d, 5d) };
                updateGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(70) });
                updateGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
                updateGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                updateGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
                updateGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var qtyLabel = new Label { Text = "Adjust Qty Validated:" };
                qtyLabel.SetDynamicResource(VisualElement.StyleProperty, "LabelBoldStyle");
                qtyLabel.VerticalTextAlignment = TextAlignment.Center;
                Grid.SetRow(qtyLabel, 0);
                Grid.SetColumn(qtyLabel, 0);
                updateGrid.Children.Add(qtyLabel);

                var weightLabel = new Label { Text = "Adjust Wgt Validated:" };
                weightLabel.SetDynamicResource(VisualElement.StyleProperty, "LabelBoldStyle");
                weightLabel.VerticalTextAlignment = TextAlignment.Center;
                Grid.SetRow(weightLabel, 0);
                Grid.SetColumn(weightLabel, 1);
                updateGrid.Children.Add(weightLabel);

                var txtValidatedQty = new Entry {
                    Placeholder = "Qty...",
                    Keyboard = Keyboard.Numeric,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 150d
                };
                // Entry.Text binds two-way by default, so typed text is written back to
                // ValidatedQty on the binding context.
                txtValidatedQty.SetBinding(Entry.TextProperty, "ValidatedQty");
                Grid.SetRow(txtValidatedQty, 1);
                Grid.SetColumn(txtValidatedQty, 0);
                // All three entries share this page-level focus handler, so changing it affects
                // every field in the popup.
                txtValidatedQty.Focused += root.SelectEntry_Focused;
                updateGrid.Children.Add(txtValidatedQty);

                var txtPValidatedWeight = new Entry {
                    Placeholder = "Weight...",
                    Keyboard = Keyboard.Numeric,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 150d
                };
                txtPValidatedWeight.SetBinding(Entry.TextProperty, "ValidatedWeight");
                Grid.SetRow(txtPValidatedWeight, 1);
                Grid.SetColumn(txtPValidatedWeight, 1);
                txtPValidatedWeight.Focused += root.SelectEntry_Focused;
                updateGrid.Children.Add(txtPValidatedWeight);

                var butUpdate = new Button { Text = "Update" };
                Grid.SetRow(butUpdate, 1);
                Grid.SetColumn(butUpdate, 2);
                // No CommandParameter is set. The command sees the typed quantity and weight only
                // through the two-way Text bindings.
                butUpdate.SetBinding(Button.CommandProperty, "UpdateValidatedCommand");
                updateGrid.Children.Add(butUpdate);

                updatePanel.Children.Add(updateGrid);

                var doneGrid = new Grid { Padding = new Thickness(5d, 10d, 5d, 5d) };
                doneGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });

                var butDone = new Button { Text = "Done" };
                Grid.SetRow(butDone, 0);
                Grid.SetColumn(butDone, 0);
                // Done uses the same ButCancel_Clicked handler as the Cancel button in the weight
                // panel, so both panels leave through one method.
                butDone.Clicked += root.ButCancel_Clicked;
                doneGrid.Children.Add(butDone);

                updatePanel.Children.Add(doneGrid);
                layout.Children.Add(updatePanel);

                // Enter product weight
                var weightPanel = new StackLayout();
                weightPanel.SetBinding(VisualElement.IsVisibleProperty, "IsPopupProductWeight");

                var weightGrid = new Grid { Padding = new Thickness(5d, 0d, 5d, 5d) };
                weightGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
                weightGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                // This entry has no binding. Its value reaches the page only through the Completed
                // handler attached below.
                var txtWeight = new Entry {
                    Placeholder = "Enter Weight here...",
                    Keyboard = Keyboard.Numeric,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 300d
                };
                Grid.SetRow(txtWeight, 0);
                Grid.SetColumn(txtWeight, 0);
                // Completed fires when the user finishes input on the entry, for example by
                // pressing Return on the keyboard.
                txtWeight.Completed += root.TxtWeight_Completed;
                txtWeight.Focused += root.SelectEntry_Focused;
                weightGrid.Children.Add(txtWeight);

                weightPanel.Children.Add(weightGrid);

                var cancelGrid = new Grid { Padding = new Thickness(5d, 30d, 5d, 5d) };
                cancelGrid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(50) });
                cancelGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var butCancelWeight = new Button { Text = "Cancel" };
                Grid.SetRow(butCancelWeight, 0);
                Grid.SetColumn(butCancelWeight, 0);
                butCancelWeight.Clicked += root.ButCancel_Clicked;
                cancelGrid.Children.Add(butCancelWeight);

                weightPanel.Children.Add(cancelGrid);
                layout.Children.Add(weightPanel);

                // The name scope is attached to the returned layout, so name lookups from this
                // content find these controls. The panels and the Done button are not registered
                // and cannot be found by name.
                INameScope nameScope = new NameScope();
                NameScope.SetNameScope(layout, nameScope);
                RegisterName(nameScope, "txtValidatedQty", txtValidatedQty);
                RegisterName(nameScope, "txtPValidatedWeight", txtPValidatedWeight);
                RegisterName(nameScope, "butUpdate", butUpdate);
                RegisterName(nameScope, "txtWeight", txtWeight);
                RegisterName(nameScope, "butCancelWeight", butCancelWeight);

                return layout;
            }

            /// <summary>
            /// Registers the element under the name and copies that name into StyleId only when
            /// StyleId is still null, so a StyleId already set is kept. For example, txtWeight ends
            /// up with StyleId "txtWeight".
            /// </summary>
            private static void RegisterName(INameScope nameScope, string name, Element element) {
                nameScope.RegisterName(name, element);
                if (element.StyleId == null)
                    element.StyleId = name;
            }
        }
    }
}
