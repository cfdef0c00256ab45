/*
 * Handles the stock transfer page's taps, popups and search picks, and passes them to base-class
 * and helper methods that work on the shared list_Transfer and list_Available_Items. A search adds
 * a single hit directly or, for a processed multi-hit, each single-alternate match. Saving and
 * posting both run the available-quantity check first, but only while App.Database.CanTransfer()
 * is ON. Posting in that same mode then clears the stored transfer and refreshes quantities.
 * Pull-to-refresh and checkbox changes rebuild or trim the displayed list, and their exceptions
 * are caught and discarded.
 */
using System;
using System.Threading.Tasks;
using FreshMvvm;


using Xamarin.Forms;

using BarcodeScanType = Valtatia.Barcoding.Barcode_ScanningEngine.BarcodeScanningTypeEnums.ScanType;

using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Views
{
    public partial class StockTransferPage : BaseStockTransferPage
    {
        #region Templates

        /// <summary>
        /// Each inflation builds a fresh header with three equal star columns holding Serial, Time
        /// and Qty, wrapped in a plain outer grid that becomes the template root.
        /// </summary>
        DataTemplate CreateSerialHeaderTemplate()
        {
            return new DataTemplate(() =>
            {
                // Header row
                var headerGrid = new Grid
                {
                    BackgroundColor = (Color)LookupTemplateResource("GridHeaderColor"),
                    Padding = new Thickness(5, 0, 5, 10)
                };
                headerGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
                headerGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

                headerGrid.Children.Add(CreateHeaderLabel("Serial", 0));
                headerGrid.Children.Add(CreateHeaderLabel("Time", 1));
                headerGrid.Children.Add(CreateHeaderLabel("Qty", 2));

                var container = new Grid();
                container.Children.Add(headerGrid);
                return container;
            });
        }

        /// <summary>
        /// Sets only the column; the row stays at the default 0, which is the header grid's single
        /// Auto row.
        /// </summary>
        Label CreateHeaderLabel(string text, int column)
        {
            var label = new Label
            {
                Text = text,
                Style = (Style)LookupTemplateResource("LabelBoldStyle"),
                VerticalTextAlignment = TextAlignment.Center
            };
            Grid.SetColumn(label, column);
            return label;
        }

        /// <summary>
        /// Checks the page's own Resources first and falls back to the application dictionary, so a
        /// page-level entry overrides an application entry with the same key.
        /// </summary>
        object LookupTemplateResource(string key)
        {
            if (Resources != null && Resources.TryGetValue(key, out var value))
            {
                return value;
            }

            return Application.Current.Resources[key];
        }

        #endregion

        #region Xamarin Objects

        async void Btnmenu_Clicked(object sender, EventArgs e)
        {
            ShowMenu();
        }

        void BtnSave_Clicked(object sender, EventArgs e)
        {
            SaveButtonClicked();
        }

        void BtnPostTransfer_Clicked(object sender, EventArgs e)
        {
            PostButtonClicked();
        }

        void BtnScanItem_Clicked(object sender, EventArgs e)
        {
            // Hide keyboard
            ItemBarcharPopup.Hide();

            StartItemBarcodeScan();
        }

        void BtnQtyScan_Clicked(object sender, EventArgs e)
        {
            // Hide keyboard
            ItemSearchAutoComplete.Unfocus();
            ItemBarcharPopup.Hide();

            StartQtyBarcodeScan();
        }

        /// <summary>
        /// Acts only on the row currently selected in listView; the selection is cleared in both
        /// branches, so the next tap on the same row selects it again.
        /// </summary>
        void Qty_Clicked(object sender, EventArgs e)
        {
            if (listView.SelectedItem == null)
            {
                return;
            }

            var selectedItem = listView.SelectedItem as Selected_Item;

            // A quantity can be changed only after an alternate has been chosen for the item;
            // otherwise an alert shows and no popup opens.
            if (selectedItem.SelectedAlternate == null)
            {
                Selected_Item.DisplayAlert(ALERT_TITLE, "You must select an alternate to change quantity");
            }
            else
            {
                StartQtyPopup(selectedItem);
            }
            listView.SelectedItem = null;
        }

        /// <summary>
        /// The three StaysOpenChanged handlers all forward to one shared
        /// SyncfusionPopup_StaysOpenChanged, so the menu, item search and quantity popups behave
        /// alike.
        /// </summary>
        void MenuPopup_StaysOpenChanged(object sender, EventArgs e)
        {
            SyncfusionPopup_StaysOpenChanged(sender, e);
        }

        void ItemBarcharPopup_StaysOpenChanged(object sender, EventArgs e)
        {
            SyncfusionPopup_StaysOpenChanged(sender, e);
        }

        void QtyPopup_StaysOpenChanged(object sender, EventArgs e)
        {
            SyncfusionPopup_StaysOpenChanged(sender, e);
        }

        /// <summary>
        /// The selected value is cast with as, so a value that isn't a SearchResult arrives as null
        /// and AddItemToTransfer returns without adding anything; the search is cleared after the
        /// add in every case.
        /// </summary>
        void ItemSearchAutoComplete_DropDownItemSelected(object sender, Syncfusion.XForms.AutoComplete.DropDownItemSelectedEventArgs e)
        {
            var searchResult = e.SelectedValue as SearchResult;

            // Add Item
            AddItemToTransfer(searchResult);

            // Clear Search
            ClearSearch();
        }

        #endregion

        #region Override

        #region Items

        /// <summary>
        /// The exceeds-available check runs only while CanTransfer() is ON; it converts
        /// list_Transfer and passes list_Transfer to the check, and a true result shows an alert
        /// and returns before Save_Transfer runs.
        /// </summary>
        protected override void SaveButtonClicked()
        {
            // If online & Can't Update Warehouse
            if(App.Database.CanTransfer() == eOnOff.ON)
            {
                if(Item_Transfer.Newtonsoft_Json_ItemTransfers_To_SQLite_ItemTransfers(list_Transfer).Check_If_Any_Item_Exceeds_Available_Qty(list_Transfer))
                {
                    Selected_Item.DisplayAlert(TITLE_ATTENTION, MSG_QTY_EXCEEDS_AVAILABLE);
                    return;
                }
            }

            // Save
            bool success = Save_Transfer(null);

            // Notify
            if (success)
            {
                Item_Transfer.DisplayAlert(TITLE_SUCCESS, MSG_SAVED, TITLE_OK);
            }
            else
            {
                Item_Transfer.DisplayAlert(TITLE_ERROR, MSG_SAVE_FAILED);
                return;
            }
        }

        /// <summary>
        /// Uses the same quantity gate and save as SaveButtonClicked; a failed save returns before
        /// any clearing, so the stored transfer is kept.
        /// </summary>
        protected override void PostButtonClicked()
        {
            // If online & Can't Update Warehouse
            if (App.Database.CanTransfer() == eOnOff.ON)
            {
                if (Item_Transfer.Newtonsoft_Json_ItemTransfers_To_SQLite_ItemTransfers(list_Transfer).Check_If_Any_Item_Exceeds_Available_Qty(list_Transfer))
                {
                    Selected_Item.DisplayAlert(TITLE_ATTENTION, MSG_QTY_EXCEEDS_AVAILABLE);
                    return;
                }
            }

            // Save
            if (!Save_Transfer(null))
            {
                Item_Transfer.DisplayAlert(TITLE_ERROR, MSG_SAVE_FAILED);
                return;
            }

            // Notify
            if(App.Database.CanTransfer() == eOnOff.ON)
            {

                // In CanTransfer ON mode the transfer is reported as uploaded, and the stored
                // transfer is cleared and item quantities refreshed; otherwise it is only reported
                // as posted and the stored data stays.
                Item_Transfer.DisplayAlert(TITLE_UPLOADED, MSG_UPLOADED_VAN, TITLE_OK);

                // Refresh Items
                App.Database.ClearSTransfer();
                list_Transfer.Items_Qty_Refresher();
            }
            else
            {
                Item_Transfer.DisplayAlert(TITLE_SAVED, MSG_POSTED, TITLE_OK);
            }
        }

        #endregion

        /// <summary>
        /// Dispatches on the result type: null and NEGATIVE_RESULT do nothing, SINGLE_RESULT adds
        /// the one hit, MULTIPLE_RESULT_PROCESSED adds each single-alternate match, and any other
        /// type is ignored; exceptions are caught and discarded.
        /// </summary>
        void AddItemToTransfer(SearchResult searchResult)
        {
            try
            {
                if (searchResult == null || searchResult.Search_Result_Type == SearchResult.SearchResultType.NEGATIVE_RESULT)
                {
                    return;
                }
                else if (searchResult.Search_Result_Type == SearchResult.SearchResultType.MULTIPLE_RESULT_PROCESSED)
                {
                    DisplayAllMatchedResults(searchResult);
                }
                else if (searchResult.Search_Result_Type == SearchResult.SearchResultType.SINGLE_RESULT)
                {
                    Add_Item_To_List(list_Transfer, searchResult.Search_Result, list_Available_Items, true);
                }
            }
            catch (Exception ex)
            { }
        }

        /// <summary>
        /// Clears the search before walking the matches; only entries with status
        /// SUCCESS_SINGLE_ALT are added, e.g. three matches of which one is SUCCESS_SINGLE_ALT add
        /// one item.
        /// </summary>
        void DisplayAllMatchedResults(SearchResult searchResult)
        {
            ClearSearch();

            var results = searchResult.Search_Result_Info as List<Search_Result_Info>;
            foreach (var Result in results)
            {
                if (Result.Search_Result_Status == SearchResult.SearchResultStatus.SUCCESS_SINGLE_ALT)
                {
                    Add_Item_To_List(list_Transfer, Result.Search_Result, list_Available_Items, true);
                }
            }
        }

        #region Qty Popup

        void QtyPopup_CancelButtonClicked(object sender, EventArgs e)
        {
            base.Remove_Zeros_Qty_Items();
        }

        #endregion

        #region Menu Item

        void BtnSync_Clicked(object sender, EventArgs e)
        {
            BarcharPopup.IsOpen = false;

            Syncronize_All_Data();
        }

        #endregion

        #region Events Overrides

        /// <summary>
        /// When no source is passed, the list is reloaded from App.Database.GetListClass() after
        /// conversion; every entry is then cast to Selected_Item into a new collection that
        /// replaces ItemsSource as a whole.
        /// </summary>
        protected override void ListView_PullToRefresh(global::System.Collections.IList pageSource)
        {
            try
            {
                // Show refreshing
                if(listView.IsPullToRefreshing == false)
                {
                    listView.IsPullToRefreshing = true;
                }

                // Refreash
                if (pageSource == null)
                {
                    try
                    {
                        pageSource = Item_Transfer.Newtonsoft_Json_All_Selected_Items_PL_To_SQLite_All_Selected_Items_PL(App.Database.GetListClass());
                    }
                    catch (Exception ex)
                    { }
                }

                ObservableRangeCollection<Selected_Item> to_Be_Displayed = new ObservableRangeCollection<Selected_Item>();
                for (int i = 0; i < pageSource.Count; i++)
                {
                    to_Be_Displayed.Add((Selected_Item)pageSource[i]);
                }

                listView.ItemsSource = to_Be_Displayed;
            }
            catch (Exception ex)
            { }
            finally
            {
                // Runs on every path, so the refresh indicator turns off even when loading or
                // casting throws.
                listView.IsPullToRefreshing = false;
            }
        }

        /// <summary>
        /// Proceeds only when the base step-one check returns true; then the selected row is
        /// converted, the selection cleared, the item removed from list_Transfer and its quantity
        /// reset in list_Available_Items before base.Process_Lists runs.
        /// </summary>
        protected override void CheckBoxStateChanged(object sender, Syncfusion.XForms.Buttons.StateChangedEventArgs e)
        {
            try
            {
                // Step 1
                if (base.CheckBoxStateChangedStep1(sender, e) == false)
                {
                    return;
                }

                Selected_Item selected_item = Item_Transfer.Newtonsoft_Json_SQLite(listView.SelectedItem);
                listView.SelectedItem = null;

                // Remove From List
                list_Transfer.Remove(selected_item);
                Item_Transfer.Set_Fresh_Qty(list_Available_Items, selected_item);
                base.Process_Lists();
            }
            catch (Exception ex)
            {
            }
        }

        #endregion

        #endregion

        #region Menu Item Override

        /// <summary>
        /// Always clears the stored transfer, refreshes quantities and returns STOP; the alert
        /// shows only in CanTransfer ON mode and is posted to the main thread so it can be raised
        /// whatever thread calls this.
        /// </summary>
        protected override WindowState AdditionalFailrueTreatment()
        {
            App.Database.ClearSTransfer();
            list_Transfer.Items_Qty_Refresher();

            if (App.Database.CanTransfer() == eOnOff.ON)
            {
                // Alert
                Device.BeginInvokeOnMainThread(async () =>
                   await this.DisplayAlert(ALERT_SYNC_NULL_TITLE, ALERT_SYNC_NULL_Message, OK_BUTTON_TEXT));
            }

            return WindowState.STOP;
        }

        #endregion
    }
}
