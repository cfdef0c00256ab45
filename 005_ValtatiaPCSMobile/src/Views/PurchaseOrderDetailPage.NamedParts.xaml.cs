/*
 * Declares the page's named controls and the template classes that produce its list header, order
 * rows, swipe actions and popup body. Each template derives from PageTemplate, which holds the
 * owning page in root, and produces its content through LoadDataTemplate. The item and swipe
 * templates call the page's own Create*Template builders and realise one view at once, while the
 * header passes its parentValues on to DetailsViewTemplate. PopupContentTemplate builds one
 * StackLayout holding every popup panel, each shown or hidden by a bound flag. Its controls are
 * wired both through bindings on the page model and through event handlers on root.
 */
using System;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using Newtonsoft.Json;
using Syncfusion.ListView.XForms;
using Syncfusion.XForms.PopupLayout;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class PurchaseOrderDetailPage : BasePurchaseOrderPage
    {
        #region Named parts
        private SfPopupLayout popupOrderDetails;
        private Label lblPurchaseOrderNo;
        private Label lblReference;
        /// <summary>
        /// The swipe templates use these lists as binding sources when a row's factory runs. Each
        /// Binding captures the list instance at that moment, so reassigning a field later does not
        /// retarget rows already built.
        /// </summary>
        private SfListView orderDetailItems;
        private SfListView orderDetailItems2;
        private DataTemplate RightSwipeTemplate;
        #endregion

        #region Templates
        /// <summary>
        /// What InitializeComponent hands each template: the page (root) and the parts it sits in
        /// (parentValues, the template itself first).
        /// </summary>
        private abstract class PageTemplate
        {
            /// <summary>
            /// The item, swipe and popup templates call this page's builders and handlers, so they
            /// throw NullReferenceException if it is unset. Only the header template reads
            /// parentValues.
            /// </summary>
            internal PurchaseOrderDetailPage root;
            internal object[] parentValues;

            internal abstract object LoadDataTemplate();
        }

        private sealed partial class DetailsViewTemplate
        {
            internal object[] parentValues;
        }

        /// <summary>The order lines' header: the five quantity captions.</summary>
        private class OrderDetailHeaderTemplate : PageTemplate
        {
            /// <summary>
            /// Hands over the same array, not a copy, so DetailsViewTemplate sees the parents
            /// exactly as they were given to this template.
            /// </summary>
            internal override object LoadDataTemplate() => new DetailsViewTemplate { parentValues = parentValues }.LoadDataTemplate();
        }

        private class OrderDetailItemTemplate : PageTemplate
        {
            /// <summary>
            /// Each call makes a new DataTemplate and runs its factory once, so every call returns
            /// a fresh Grid and never a shared one.
            /// </summary>
            internal override object LoadDataTemplate() => root.CreateOrderDetailItemTemplate().CreateContent();
        }

        private class OrderDetailRightSwipeTemplate : PageTemplate
        {
            /// <summary>
            /// The same build-and-realise step as the item template, giving a new grid with two
            /// 80-unit actions, 160 wide, per call.
            /// </summary>
            internal override object LoadDataTemplate() => root.CreateOrderDetailSwipeTemplate().CreateContent();
        }

        /// <summary>
        /// The Custom variants add nothing and behave exactly like their bases; being sealed, they
        /// end the chain.
        /// </summary>
        private sealed class CustomOrderDetailHeaderTemplate : OrderDetailHeaderTemplate { }

        private sealed class CustomOrderDetailItemTemplate : OrderDetailItemTemplate { }

        private sealed class CustomOrderDetailRightSwipeTemplate : OrderDetailRightSwipeTemplate { }

        /// <summary>
        /// The popup's panels, one per PopupShow id; the page model shows one at a time through its
        /// IsPopup* flags.
        /// </summary>
        private sealed class PopupContentTemplate : PageTemplate
        {
            /// <summary>
            /// Every panel is rebuilt on each call, with new controls and new handler subscriptions
            /// to root. Which panel shows depends only on its own bound flag, so if two flags are
            /// true at once, two panels appear stacked.
            /// </summary>
            internal override object LoadDataTemplate()
            {
                var content = new StackLayout { Padding = new Thickness(5) };

                // 1: additional information (batch, temperature, dates)
                var txtBatch = NewEntry("BatchNo", "Batch No");
                // The lambda casts the sender to Entry, which holds because only txtBatch raises
                // this event.
                txtBatch.TextChanged += (s, e) => root.TxtBatchNumber_TextChanged((Entry)s, e);
                var butBatch = new Button { Text = "Select Batch" };
                butBatch.Clicked += root.ButBatchSelect_Clicked;
                var dpProd = NewDatePicker("ProdDate");
                dpProd.DateSelected += root.DatePickerProdDate_DateSelected;
                var dpExpiry = NewDatePicker("ExpDate");
                dpExpiry.DateSelected += root.DatePickerExpiryDate_DateSelected;
                var butLock = new Button();
                butLock.SetBinding(Button.TextProperty, "IsOrderLockedText");
                butLock.Clicked += root.ButOrderLock_Clicked;
                var swFrozen = new Switch();
                swFrozen.SetBinding(Switch.IsToggledProperty, "IsFrozen");
                content.Children.Add(Panel("IsPopupBatch", txtBatch, butBatch, NewEntry("Temperature", "Temperature", Keyboard.Numeric),
                    dpProd, dpExpiry, swFrozen, butLock, NewButton("Save", "SaveCommand")));

                // 2: one order line (individual batch and temperature, carton add)
                content.Children.Add(Panel("IsPopupAdd", NewEntry("OrderDetailBatchNo", "Batch No"), NewEntry("OrderDetailTemperature", "Temperature", Keyboard.Numeric),
                    NewEntry("AddReceivedPieces", "Pieces", Keyboard.Numeric), NewEntry("AddReceivedQty", "Quantity", Keyboard.Numeric),
                    NewEntry("AddReceivedWeight", "Weight", Keyboard.Numeric), NewButton("Add Carton", "AddCartonCommand"), NewButton("Done", "DoneOrderDetailCommand")));

                // 3: batch selection
                var dpBatch = NewDatePicker("BatchDate");
                dpBatch.DateSelected += root.DatePickerBatchDate_DateSelected;
                var lvBatches = new SfListView { ItemSize = 40, HeightRequest = 250, HeaderTemplate = new DataTemplate(root.LoadHeaderTemplate), ItemTemplate = new DataTemplate(root.LoadDataTemplate) };
                lvBatches.SetBinding(SfListView.ItemsSourceProperty, "BatchList");
                lvBatches.ItemTapped += root.BatchNumbers_ItemTapped;
                var butOkBatch = new Button { Text = "OK" };
                butOkBatch.Clicked += root.ButOkBatch_Clicked;
                content.Children.Add(Panel("IsPopupSelectBatch", dpBatch, lvBatches, butOkBatch));

                // 4: weight of a carton without one
                var txtWeight = new Entry { Placeholder = "Weight", Keyboard = Keyboard.Numeric };
                txtWeight.Completed += root.TxtWeight_Completed;
                content.Children.Add(Panel("IsPopupProductWeight", txtWeight));

                // 5: pallet location
                var lvLocations = new SfListView { ItemSize = 40, HeightRequest = 250, HeaderTemplate = root.CreateLocationHeaderTemplate(), ItemTemplate = root.CreateLocationItemTemplate() };
                lvLocations.SetBinding(SfListView.ItemsSourceProperty, "PalletLocationList");
                // TwoWay pushes the tapped row back to SelectedPalletLocation, so the page model
                // already holds the choice when OK is pressed.
                lvLocations.SetBinding(SfListView.SelectedItemProperty, "SelectedPalletLocation", BindingMode.TwoWay);
                var butOkLocation = new Button { Text = "OK" };
                butOkLocation.Clicked += root.ButOkLocation_Clicked;
                content.Children.Add(Panel("IsPopupSelectLocation", lvLocations, butOkLocation));

                // 6: non-traceable quantity and weight
                var txtQty = NewEntry("EANQty", "Quantity", Keyboard.Numeric);
                // The quantity entry is both bound to EANQty and watched by a handler, while the
                // weight entry has no binding and reaches the page only through its handler.
                txtQty.TextChanged += root.TxtReceivedQty_TextChanged;
                var txtQtyWeight = new Entry { Placeholder = "Weight", Keyboard = Keyboard.Numeric };
                txtQtyWeight.TextChanged += root.TxtReceivedWeight_TextChanged;
                var swOverride = new Switch();
                swOverride.Toggled += root.SwitchOverride_Toggled;
                var butCancel = new Button { Text = "Cancel" };
                butCancel.Clicked += root.ButCancel_Clicked;
                content.Children.Add(Panel("IsPopupProductQtyWeight", txtQty, txtQtyWeight, swOverride, NewButton("OK", "NonTraceableCommand"), butCancel));

                // 7, 9: serial entry
                content.Children.Add(Panel("IsPopupTraceable", NewEntry("ExternalSerialNo", "Serial No"), NewButton("OK", "TraceableManualQtyCommand")));
                // Both serial panels bind their own Entry to ExternalSerialNo TwoWay, so text
                // typed in one also appears in the other through the shared property.
                content.Children.Add(Panel("IsPopupTraceableNoSerial", NewEntry("ExternalSerialNo", "Serial No"), NewButton("OK", "TraceableManualSerialCommand"),
                    NewButton("No Serial", "ProcessNonTraceableNoSerialCommand")));

                // 8: stock label copies
                content.Children.Add(Panel("IsPrintStockLabel", NewEntry("PrintQty", "Copies", Keyboard.Numeric), NewButton("Print", "PrintStockLabelCommand")));
                return content;
            }

            /// <summary>
            /// Children are added in argument order, top to bottom; with no children the panel is
            /// empty but still bound to its flag.
            /// </summary>
            private static StackLayout Panel(string strVisiblePath, params View[] avwChildren)
            {
                var slPanel = new StackLayout();
                slPanel.SetBinding(VisualElement.IsVisibleProperty, strVisiblePath);
                foreach (View vwChild in avwChildren)
                    slPanel.Children.Add(vwChild);
                return slPanel;
            }

            private static Entry NewEntry(string strPath, string strPlaceholder, Keyboard kbKeyboard = null)
            {
                // Keyboard.Default is not a compile-time constant, so it cannot be the parameter's
                // default; null is the default and is swapped for Keyboard.Default here.
                var entry = new Entry { Placeholder = strPlaceholder, Keyboard = kbKeyboard ?? Keyboard.Default };
                entry.SetBinding(Entry.TextProperty, strPath, BindingMode.TwoWay);
                return entry;
            }

            private static DatePicker NewDatePicker(string strPath)
            {
                var datePicker = new DatePicker();
                // No mode is given, so DatePicker.Date's own default, TwoWay, applies and a picked
                // date reaches the bound property as well as raising DateSelected.
                datePicker.SetBinding(DatePicker.DateProperty, strPath);
                return datePicker;
            }

            private static Button NewButton(string strText, string strCommand)
            {
                var button = new Button { Text = strText };
                // The command name is resolved against the popup content's binding context. A name
                // that context lacks leaves Command null, and the button then does nothing when
                // clicked.
                button.SetBinding(Button.CommandProperty, strCommand);
                return button;
            }
        }
        #endregion
    }
}
