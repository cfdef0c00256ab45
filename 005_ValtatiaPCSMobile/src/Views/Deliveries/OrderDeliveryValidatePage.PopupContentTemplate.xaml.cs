/*
 * Builds in code the popup content for the delivery validation page. The content is one vertical
 * StackLayout holding four sibling panels: delivery info, serial number, delivery selection and
 * non-traceable quantity. A boolean property on the binding context decides which panels are
 * visible. Fields bind to properties of whatever binding context the popup receives. Buttons
 * either run commands from that context or call page handlers reached through the root field. The
 * delivery list builds its header and rows through two other nested template classes that get the
 * same root. Finally the named controls are registered in a NameScope on the returned layout so
 * they can be found by name.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Custom_Classes;
using Syncfusion.ListView.XForms;
using Syncfusion.SfAutoComplete.XForms;
using System;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    public partial class OrderDeliveryValidatePage : BaseScannerPage
    {
        private sealed partial class PopupContentTemplate
        {
            /// <summary>
            /// Every call builds a new, unshared control tree. The root field is dereferenced for
            /// resource lookup and for every event subscription, so it has to be assigned before
            /// this runs or a NullReferenceException follows.
            /// </summary>
            internal object LoadDataTemplate()
            {
                // Resolves the platform's Small named size for the given control type, because the
                // platform may return a different value for each type.
                double SmallFont(Type type) => Device.GetNamedSize(NamedSize.Small, type);

                // Looks in the page's own resources first and then in the application's. A key
                // missing from both fails at the application-level indexer rather than returning
                // null.
                object FindResource(string key)
                {
                    // The null check covers a page that has no resource dictionary of its own.
                    if (root.Resources != null && root.Resources.TryGetValue(key, out var value))
                        return value;
                    return Application.Current.Resources[key];
                }

                var layout = new StackLayout
                {
                    VerticalOptions = LayoutOptions.FillAndExpand,
                    HorizontalOptions = LayoutOptions.FillAndExpand
                };

                // Info popup
                var infoPopup = new StackLayout();
                // The four panels are siblings in the same layout and are not exclusive here. If
                // the context sets more than one of these flags, those panels stack one above
                // another.
                infoPopup.SetBinding(VisualElement.IsVisibleProperty, "IsPopupInfo");

                var infoFields = new StackLayout { VerticalOptions = LayoutOptions.Start };

                var lblVehicles = new Label
                {
                    Text = "Vehicle:",
                    FontAttributes = FontAttributes.Bold,
                    FontSize = SmallFont(typeof(Label))
                };
                Grid.SetRow(lblVehicles, 0);
                infoFields.Children.Add(lblVehicles);

                var sacVehicle = new SfAutoComplete();
                // The vehicle list comes from the context's Vehicles collection. Each item is
                // displayed by its CarPlate member, and the chosen item is bound to
                // SelectedVehicle.
                sacVehicle.SetBinding(SfAutoComplete.DataSourceProperty, "Vehicles");
                sacVehicle.SetValue(SfAutoComplete.TextSizeProperty, SmallFont(typeof(SfAutoComplete)));
                sacVehicle.SetValue(SfAutoComplete.DisplayMemberPathProperty, "CarPlate");
                sacVehicle.SetBinding(SfAutoComplete.SelectedItemProperty, "SelectedVehicle");
                infoFields.Children.Add(sacVehicle);

                var lblTransportCompany = new Label
                {
                    Text = "Transport Company:",
                    FontAttributes = FontAttributes.Bold,
                    FontSize = SmallFont(typeof(Label))
                };
                infoFields.Children.Add(lblTransportCompany);

                var eTransportCompany = new Entry { FontSize = SmallFont(typeof(Entry)) };
                eTransportCompany.SetBinding(Entry.TextProperty, "TransportCompany");
                // The entry and the picker both depend on SelectTransportCompany. The picker uses
                // the flag directly, while the entry passes it through the notConvert resource
                // converter. Which of the two shows therefore depends on that converter. A
                // resource under that key that is not an IValueConverter makes the cast throw.
                eTransportCompany.SetBinding(VisualElement.IsVisibleProperty,
                    new Binding("SelectTransportCompany", converter: (IValueConverter)FindResource("notConvert")));
                infoFields.Children.Add(eTransportCompany);

                var pTransportCompany = new Picker { FontSize = SmallFont(typeof(Picker)) };
                pTransportCompany.SetBinding(Picker.ItemsSourceProperty, "TransportCompanies");
                // The picker has no SelectedItem binding. Selection changes and binding-context
                // changes are handled by the page's two handlers instead, so whatever reaches the
                // context from the picker goes through that code.
                pTransportCompany.SelectedIndexChanged += root.pTransportCompany_SelectedIndexChanged;
                pTransportCompany.BindingContextChanged += root.pTransportCompany_BindingContextChanged;
                pTransportCompany.SetBinding(VisualElement.IsVisibleProperty, "SelectTransportCompany");
                infoFields.Children.Add(pTransportCompany);

                var lblComments = new Label
                {
                    Text = "Comments:",
                    FontAttributes = FontAttributes.Bold,
                    FontSize = SmallFont(typeof(Label))
                };
                infoFields.Children.Add(lblComments);

                var eComments = new Entry { FontSize = SmallFont(typeof(Entry)) };
                eComments.SetBinding(Entry.TextProperty, "Comments");
                infoFields.Children.Add(eComments);

                var lblTrailerHygieneSatisfactory = new Label
                {
                    Text = "Trailer Hygiene:",
                    FontAttributes = FontAttributes.Bold,
                    FontSize = SmallFont(typeof(Label))
                };
                infoFields.Children.Add(lblTrailerHygieneSatisfactory);

                var eTrailerHygieneSatisfactory = new CheckBox();
                // The hygiene checkbox's checked state is bound to TrailerHygieneSatisfactory.
                eTrailerHygieneSatisfactory.SetBinding(CheckBox.IsCheckedProperty, "TrailerHygieneSatisfactory");
                infoFields.Children.Add(eTrailerHygieneSatisfactory);

                infoPopup.Children.Add(infoFields);

                var infoButtons = new Grid { VerticalOptions = LayoutOptions.End };

                // Close calls the page's click handler, while Save runs UpdateCommand from the
                // binding context. The Cancel buttons in the other three panels subscribe to the
                // same btnClose_Clicked handler.
                var btnClose = new Button { Text = "Close", FontSize = SmallFont(typeof(Button)) };
                btnClose.Clicked += root.btnClose_Clicked;
                Grid.SetColumn(btnClose, 0);
                infoButtons.Children.Add(btnClose);

                var btnUpdate = new Button { Text = "Save", FontSize = SmallFont(typeof(Button)) };
                btnUpdate.SetBinding(Button.CommandProperty, "UpdateCommand");
                Grid.SetColumn(btnUpdate, 1);
                infoButtons.Children.Add(btnUpdate);

                infoPopup.Children.Add(infoButtons);
                layout.Children.Add(infoPopup);

                // Serial number popup
                var serialPopup = new StackLayout();
                // The serial panel is shown by IsPopupSerial. Its label text also comes from the
                // context through SerialNoLabel, so the caption can change with the context's
                // state.
                serialPopup.SetBinding(VisualElement.IsVisibleProperty, "IsPopupSerial");

                var serialFields = new StackLayout { VerticalOptions = LayoutOptions.Start };

                // Two equal star columns put the serial label on the left and the pallet switch on
                // the right in the same row.
                var serialHeader = new Grid
                {
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star }
                    }
                };

                var lblSerialNo = new Label { FontAttributes = FontAttributes.Bold };
                lblSerialNo.SetBinding(Label.TextProperty, "SerialNoLabel");
                Grid.SetRow(lblSerialNo, 0);
                Grid.SetColumn(lblSerialNo, 0);
                serialHeader.Children.Add(lblSerialNo);

                var swtIsPallet = new Switch();
                swtIsPallet.SetBinding(Switch.IsToggledProperty, "IsPallet");
                Grid.SetRow(swtIsPallet, 0);
                Grid.SetColumn(swtIsPallet, 1);
                serialHeader.Children.Add(swtIsPallet);

                serialFields.Children.Add(serialHeader);

                // The numeric keyboard only changes the on-screen keyboard. The bound SerialNo
                // still receives the entry's text as a string.
                var eSerialNo = new Entry { Keyboard = Keyboard.Numeric };
                eSerialNo.SetBinding(Entry.TextProperty, "SerialNo");
                serialFields.Children.Add(eSerialNo);

                serialPopup.Children.Add(serialFields);

                var serialButtons = new Grid { VerticalOptions = LayoutOptions.End };

                var btnCancel = new Button { Text = "Cancel", FontSize = SmallFont(typeof(Button)) };
                btnCancel.Clicked += root.btnClose_Clicked;
                Grid.SetColumn(btnCancel, 0);
                serialButtons.Children.Add(btnCancel);

                var btnSerialOk = new Button { Text = "Ok", FontSize = SmallFont(typeof(Button)) };
                // Ok runs SerialCommand from the context, and the serial entry and switch feed it
                // through their bindings.
                btnSerialOk.SetBinding(Button.CommandProperty, "SerialCommand");
                Grid.SetColumn(btnSerialOk, 1);
                serialButtons.Children.Add(btnSerialOk);

                serialPopup.Children.Add(serialButtons);
                layout.Children.Add(serialPopup);

                // Delivery selection popup
                var deliveriesPopup = new StackLayout();
                deliveriesPopup.SetBinding(VisualElement.IsVisibleProperty, "IsPopupDeliveries");

                // Rows 0, 1 and 3 size to their content (date label, date picker, buttons). Row 2
                // is star-sized, so the delivery list gets the remaining height. The label, picker
                // and list span both columns, and the two buttons split row 3.
                var deliveriesGrid = new Grid
                {
                    VerticalOptions = LayoutOptions.Start,
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto },
                        new RowDefinition { Height = GridLength.Auto },
                        new RowDefinition { Height = GridLength.Star },
                        new RowDefinition { Height = GridLength.Auto }
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star }
                    }
                };

                var lblDeliveryDate = new Label { Text = "Delivery Date:", FontAttributes = FontAttributes.Bold };
                Grid.SetRow(lblDeliveryDate, 0);
                Grid.SetColumnSpan(lblDeliveryDate, 2);
                deliveriesGrid.Children.Add(lblDeliveryDate);

                var dpDeliveryDate = new DatePicker();
                dpDeliveryDate.SetBinding(DatePicker.DateProperty, "SelectedDate");
                // The date is bound to SelectedDate, but the page reacts through the Unfocused
                // handler, that is, when the picker loses focus rather than on each date change.
                dpDeliveryDate.Unfocused += root.dpDeliveryDate_Unfocused;
                Grid.SetRow(dpDeliveryDate, 1);
                Grid.SetColumnSpan(dpDeliveryDate, 2);
                deliveriesGrid.Children.Add(dpDeliveryDate);

                var deliveriesList = new SfListView { AutoFitMode = AutoFitMode.Height };
                deliveriesList.SetBinding(SfListView.ItemsSourceProperty, "Deliveries");
                // The chosen delivery is bound to ItemDelivery, which the Select button's
                // SelectDeliveryCommand can then act on.
                deliveriesList.SetBinding(SfListView.SelectedItemProperty, "ItemDelivery");
                Grid.SetRow(deliveriesList, 2);
                Grid.SetColumnSpan(deliveriesList, 2);

                // The header and item template objects receive the same root so their controls can
                // reach the page. DataTemplate calls their LoadDataTemplate method each time it
                // creates content, so every header and row gets its own controls.
                var headerTemplate = new DeliveryHeaderTemplate { root = root };
                deliveriesList.HeaderTemplate = new DataTemplate(headerTemplate.LoadDataTemplate);

                var itemTemplate = new DeliveryItemTemplate { root = root };
                deliveriesList.ItemTemplate = new DataTemplate(itemTemplate.LoadDataTemplate);

                deliveriesGrid.Children.Add(deliveriesList);

                var btnSelectDeliveryCancel = new Button { Text = "Cancel", FontSize = SmallFont(typeof(Button)) };
                btnSelectDeliveryCancel.Clicked += root.btnClose_Clicked;
                Grid.SetRow(btnSelectDeliveryCancel, 3);
                Grid.SetColumn(btnSelectDeliveryCancel, 0);
                deliveriesGrid.Children.Add(btnSelectDeliveryCancel);

                var btnSelectDelivery = new Button { Text = "Select", FontSize = SmallFont(typeof(Button)) };
                btnSelectDelivery.SetBinding(Button.CommandProperty, "SelectDeliveryCommand");
                Grid.SetRow(btnSelectDelivery, 3);
                Grid.SetColumn(btnSelectDelivery, 1);
                deliveriesGrid.Children.Add(btnSelectDelivery);

                deliveriesPopup.Children.Add(deliveriesGrid);
                layout.Children.Add(deliveriesPopup);

                // Non-traceable quantity popup
                var nonTraceablePopup = new StackLayout();
                nonTraceablePopup.SetBinding(VisualElement.IsVisibleProperty, "IsPopupNonTraceable");

                // Padding is 5 on the left, right and bottom with none on top. One star column
                // holds the label above the quantity entry.
                var qtyGrid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 5),
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto },
                        new RowDefinition { Height = GridLength.Auto }
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star }
                    }
                };

                var lblQty = new Label { Text = "Qty to Validate:" };
                lblQty.Style = (Style)FindResource("LabelBoldStyle");
                Grid.SetRow(lblQty, 0);
                Grid.SetColumn(lblQty, 0);
                qtyGrid.Children.Add(lblQty);

                // CustomSelectAllEntry is set to Entry's TextProperty, which is bound to
                // NonTraceableQty. It asks for a 300-unit width while StartAndExpand keeps it
                // aligned to the start.
                var eQty = new CustomSelectAllEntry
                {
                    Placeholder = "Enter Qty here...",
                    Keyboard = Keyboard.Numeric,
                    HorizontalOptions = LayoutOptions.StartAndExpand,
                    WidthRequest = 300
                };
                eQty.SetBinding(Entry.TextProperty, "NonTraceableQty");
                Grid.SetRow(eQty, 1);
                Grid.SetColumn(eQty, 0);
                qtyGrid.Children.Add(eQty);

                nonTraceablePopup.Children.Add(qtyGrid);

                // The 30-unit top padding separates the Cancel and Ok buttons from the quantity
                // field. Their two equal columns match the layout used in the serial and delivery
                // panels.
                var qtyButtons = new Grid
                {
                    Padding = new Thickness(5, 30, 5, 5),
                    RowDefinitions =
                    {
                        new RowDefinition { Height = GridLength.Auto }
                    },
                    ColumnDefinitions =
                    {
                        new ColumnDefinition { Width = GridLength.Star },
                        new ColumnDefinition { Width = GridLength.Star }
                    }
                };

                // Unlike the buttons in the other panels, these two get no explicit Small font
                // size.
                var btnQtyCancel = new Button { Text = "Cancel" };
                Grid.SetRow(btnQtyCancel, 0);
                Grid.SetColumn(btnQtyCancel, 0);
                btnQtyCancel.Clicked += root.btnClose_Clicked;
                qtyButtons.Children.Add(btnQtyCancel);

                var btnQtyOk = new Button { Text = "Ok" };
                Grid.SetRow(btnQtyOk, 0);
                Grid.SetColumn(btnQtyOk, 1);
                // Ok runs NonTraceableCommand. Cancel shares the page's close handler.
                btnQtyOk.SetBinding(Button.CommandProperty, "NonTraceableCommand");
                qtyButtons.Children.Add(btnQtyOk);

                nonTraceablePopup.Children.Add(qtyButtons);
                layout.Children.Add(nonTraceablePopup);

                // Named elements
                var nameScope = new NameScope();
                // Attaching the scope to the returned layout lets a FindByName lookup on that
                // layout resolve the names registered below.
                NameScope.SetNameScope(layout, nameScope);

                // RegisterName is reached through the INameScope interface cast. Each name should
                // be registered only once.
                void Register(string name, Element element)
                {
                    ((INameScope)nameScope).RegisterName(name, element);
                    // A StyleId that is already set is kept; otherwise the element takes its
                    // registered name as StyleId.
                    if (element.StyleId == null)
                        element.StyleId = name;
                }

                // Only these twenty controls are named. The delivery list, the quantity label, the
                // quantity entry, the quantity buttons and the container layouts are not
                // registered, so they cannot be found by name.
                Register("lblVehicles", lblVehicles);
                Register("sacVehicle", sacVehicle);
                Register("lblTransportCompany", lblTransportCompany);
                Register("eTransportCompany", eTransportCompany);
                Register("pTransportCompany", pTransportCompany);
                Register("lblComments", lblComments);
                Register("eComments", eComments);
                Register("lblTrailerHygieneSatisfactory", lblTrailerHygieneSatisfactory);
                Register("eTrailerHygieneSatisfactory", eTrailerHygieneSatisfactory);
                Register("btnClose", btnClose);
                Register("btnUpdate", btnUpdate);
                Register("lblSerialNo", lblSerialNo);
                Register("swtIsPallet", swtIsPallet);
                Register("eSerialNo", eSerialNo);
                Register("btnCancel", btnCancel);
                Register("btnSerialOk", btnSerialOk);
                Register("lblDeliveryDate", lblDeliveryDate);
                Register("dpDeliveryDate", dpDeliveryDate);
                Register("btnSelectDeliveryCancel", btnSelectDeliveryCancel);
                Register("btnSelectDelivery", btnSelectDelivery);

                // The returned root contains all four panels, and their bindings resolve against
                // whatever binding context the layout is given.
                return layout;
            }
        }
    }
}
