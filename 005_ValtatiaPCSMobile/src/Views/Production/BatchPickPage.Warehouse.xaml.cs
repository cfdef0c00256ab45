/*
 * Handles button, text and completion events for the warehouse side of the batch pick screen. The
 * handlers read state from BatchPickPageModel and then either update that model, refilter
 * BatchPickDetailsGrid, or push another page model. Most navigations pass one string argument:
 * WhNumber, PickListNo, Distributorcode, Lot and LocationCode joined with "+", and for some pages
 * the TxtStockDenomMeas text comes first. TxtStockDenomMeas acts as shared state: release and
 * measurement changes write into it and lock it read-only, and later navigations read it back. The
 * file also builds the product summary row template in code and holds a few Syncfusion grid
 * helpers.
 */
using Valtatia.PCS.Mobile.Controls;
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Syncfusion.SfDataGrid.XForms;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace Valtatia.PCS.Mobile.Views.Production
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class BatchPickPage : BaseScannerPage
    {

        /// <summary>
        /// Open Views.Scanning.DenomScanningPage
        /// </summary>
        private void OnDenomScanClicked(object sender, EventArgs e)
        {
            try
            {
                // The raw stock measurement text is formatted by
                // GlobalConfigurations.GetFormattedDenomString before the denomination scanning
                // page receives it.
                CoreMethods.PushPageModel<DenomScanningPageModel>(GlobalConfigurations.GetFormattedDenomString(TxtStockDenomMeas.Text), addToNavigationStack: false);
            }
            catch (Exception ex)
            {
                ex.DisplayError(false);
            }
        }


        /// <summary>
        /// Release Batch
        /// </summary>
        public async void OnReleaseClicked(object sender, EventArgs e)
        {
            // The busy indicator is scoped by the using block, so it is disposed when the handler
            // completes. That includes the early return after the user declines and the path where
            // the catch reports an exception.
            using (new HourGlass())
            {
                try
                {
                    // The pressed control must be a CustomButton whose CommandParameter holds a
                    // bool. Any other sender or parameter makes this cast throw, and the catch
                    // below reports the error.
                    bool Response = await ConfirmPickWithUser((bool)(sender as CustomButton).CommandParameter);
                    if (!Response)
                        return;

                    // The release request is sent only after the user has confirmed. Its result
                    // enum alone decides which message follows.
                    Enums.ReleaseBatchRequestResult result = await BatchPickPageModel.ReleaseBatchAsync();

                    switch (result)
                    {
                        case Enums.ReleaseBatchRequestResult.Success:
                            // A successful release moves a Pending pick list to InProcess. Any
                            // other status is left unchanged, and the measurement field is then
                            // not touched.
                            if (BatchPickPageModel.PickListDetailsStatus == PickStatus.Pending)
                            {
                                BatchPickPageModel.PickListDetailsStatus = PickStatus.InProcess;

                                if (BatchPickPageModel.PickListDetails.Any(p => p.StockMeasurement.Length > 0))
                                {
                                    // FirstOrDefault cannot return null here, because Any has just
                                    // checked the same predicate. Locking the field keeps the
                                    // released measurement fixed for the pages opened later from
                                    // this screen.
                                    TxtStockDenomMeas.Text = BatchPickPageModel.PickListDetails.FirstOrDefault(p => p.StockMeasurement.Length > 0).StockMeasurement;
                                    TxtStockDenomMeas.IsReadOnly = true;
                                }
                            }

                            DependencyService.Get<IVibrate>().LongVibrate();

                            // btnReleaseFlag selects the longer message that sends the user to the
                            // staging area.
                            await CoreMethods.DisplayAlert("Released", btnReleaseFlag ? "Released.  Please move to Staging Area." : "Released", "OK");
                            break;

                        case Enums.ReleaseBatchRequestResult.ExceedsMaxWeight:
                            await CoreMethods.DisplayAlert("Alert", "Max Weight exceeded");
                            break;

                        case Enums.ReleaseBatchRequestResult.ExceedsMaxCount:
                            await CoreMethods.DisplayAlert("Alert", "Max Count exceeded");
                            break;

                        // Any result not listed above, including future enum values, falls through
                        // to the generic message.
                        default:
                            await CoreMethods.DisplayAlert("Alert", "Something went wrong");
                            break;
                    }

                    // The footer is refreshed after every branch of the switch, but not when the
                    // user declines the confirmation or an exception is thrown.
                    setPickListFooterValues();
                }
                catch (Exception ex)
                {
                    ex.DisplayError();
                }
            }
        }


        /// <summary>
        /// FilterFields
        /// </summary>
        public void OnFilterTextChanged(object sender, TextChangedEventArgs e)
        {
            try
            {
                // No filtering happens while OldTextValue is null. Going from non-empty to empty
                // text, for example "abc" to "", restores a fresh copy of all PickListDetails rows
                // instead of filtering.
                if (e.OldTextValue != null)
                {
                    if (e.OldTextValue.Length > 0 && e.NewTextValue.Length == 0)
                    {
                        BatchPickDetailsGrid.ItemsSource = new ObservableCollection<PickListDetailModel>(BatchPickPageModel.PickListDetails);
                        return;
                    }

                    ObservableCollection<PickListDetailModel> FilteredObjects = new ObservableCollection<PickListDetailModel>();

                    // The three radio checks are independent ifs, so the grid ends up with the
                    // result of the last checked option, and it stays unchanged if none is
                    // checked. Matching is a lower-cased substring test: typing "a12" matches lot
                    // "LA123".
                    if (RbLot.IsChecked == true)
                    {
                        FilteredObjects = new ObservableCollection<PickListDetailModel>(
                            BatchPickPageModel.PickListDetails.Where(r => r.fldLotNumber.ToLower().Contains((sender as Entry).Text.ToLower())));
                        BatchPickDetailsGrid.ItemsSource = FilteredObjects;
                    }

                    if (RbProductCode.IsChecked == true)
                    {
                        FilteredObjects = new ObservableCollection<PickListDetailModel>(
                            BatchPickPageModel.PickListDetails.Where(r => r.fldProductCode.ToLower().Contains((sender as Entry).Text.ToLower())));
                        BatchPickDetailsGrid.ItemsSource = FilteredObjects;
                    }

                    if (RbLocation.IsChecked == true)
                    {
                        FilteredObjects = new ObservableCollection<PickListDetailModel>(
                            BatchPickPageModel.PickListDetails.Where(r => r.fldProductionLocation.ToLower().Contains((sender as Entry).Text.ToLower())));
                        BatchPickDetailsGrid.ItemsSource = FilteredObjects;
                    }
                }

            }
            catch (Exception ex)
            {
                ex.DisplayError(false);
            }
        }


        /// <summary>
        /// Open batch items detail page
        /// </summary>
        private void OnPickedBoxScanClicked(object sender, EventArgs e)
        {
            // Opens the picked items page without narrowing filteredOutput first.
            FilterPickedItemsPage(false);
        }

        /// <summary>
        /// Filter picked items by Output/Staged
        /// </summary>
        private void onFilterStgClicked(object sender, EventArgs e)
        {
            // Passing true narrows filteredOutput to the staged rows before the page opens.
            FilterPickedItemsPage(true);
        }


        /// <summary>
        /// Filter Picked Items
        /// </summary>
        /// <param name="FilterStgItems"></param>
        public void FilterPickedItemsPage(bool FilterStgItems)
        {
            try
            {
                if (FilterStgItems)
                {
                    // If no picked item carries reason code "STG", nothing happens. filteredOutput
                    // keeps its previous contents and no page is opened.
                    if (!BatchPickPageModel.PickedItems.Any(r => r.fldReasonCd == "STG"))
                        return;

                    // The collection is cleared and refilled in place rather than replaced, so any
                    // existing reference to filteredOutput sees only the STG rows afterwards.
                    BatchPickPageModel.filteredOutput.Clear();
                    BatchPickPageModel.PickedItems.Where(r => r.fldReasonCd == "STG").ToList().ForEach(BatchPickPageModel.filteredOutput.Add);
                }

                // The argument holds five fields in a fixed order: warehouse, pick list,
                // distributor, lot, location. It has no measurement prefix.
                CoreMethods.PushPageModel<BatchPickItemPageModel>(BatchPickPageModel.WhNumber + "+" + BatchPickPageModel.PickListNo +
                 "+" + BatchPickPageModel.Distributorcode + "+" + BatchPickPageModel.Lot + "+" + BatchPickPageModel.LocationCode, addToNavigationStack: false);
            }
            catch (Exception ex)
            {
                ex.DisplayError(false);
            }
        }


        /// <summary>
        /// OnMeasurement Change
        /// </summary>
        public async void OnChangeMeasurementClicked(object sender, EventArgs e)
        {
            using (new HourGlass())
            {
                try
                {
                    // The query is deferred: it is evaluated by Any below against the current
                    // detail rows whose ReasonCode is empty.
                    var PendingItems = BatchPickPageModel.PickListDetails.Where(p => p.ReasonCode == string.Empty && p.fldProductCode.Contains(""));

                    // The confirmation appears only when one of those rows already has an SSCC.
                    // Otherwise the change page opens directly.
                    if (PendingItems.Any(p => p.Sscc.Length > 0))
                    {
                        if (!await CoreMethods.DisplayAlert("Pick items already exist", "Are you sure you would like to change the stock measurement?", Langauge.Yes, Langauge.No))
                            return;
                    }

                    // The awaited bool is the change page's outcome. The argument begins with the
                    // current measurement text, followed by the same five fields used elsewhere.
                    bool Result = await CoreMethods.PushPageModel<ChangeStockMeasurementPageModel>(TxtStockDenomMeas.Text + "+" + BatchPickPageModel.WhNumber + "+" + BatchPickPageModel.PickListNo
                         + "+" + BatchPickPageModel.Distributorcode + "+" + BatchPickPageModel.Lot + "+" + BatchPickPageModel.LocationCode, false, true);

                    // After a successful change, the grid filter matching the checked radio button
                    // is reapplied. The filter handlers ignore their arguments, so placeholder
                    // objects are enough.
                    if (Result)
                    {
                        if (RbUnPicked.IsChecked == true)
                            onFilterUnpickedCLicked(new object(), new EventArgs());

                        if (RbAll.IsChecked == true)
                            onFilterAllClicked(new object(), new EventArgs());

                        if (RbPicked.IsChecked == true)
                            onFilterPickedCLicked(new object(), new EventArgs());

                        // The field takes the first row's measurement. If PickListDetails is
                        // empty, FirstOrDefault returns null, this line throws, and the catch
                        // shows the alert.
                        TxtStockDenomMeas.Text = BatchPickPageModel.PickListDetails.FirstOrDefault().StockMeasurement;

                        TxtStockDenomMeas.IsReadOnly = true;
                    }
                }
                catch (Exception ex)
                {
                    ex.DisplayAlert();
                }
            }
        }

        /// <summary>
        /// Space Weight
        /// </summary>
        private async void OnSpaceWeightClick(object sender, EventArgs e)
        {
            try
            {
                // The space weight page receives the same measurement-prefixed argument as the
                // measurement change page.
                await CoreMethods.PushPageModel<SpaceWeightPageModel>(TxtStockDenomMeas.Text + "+" + BatchPickPageModel.WhNumber + "+" + BatchPickPageModel.PickListNo +
                    "+" + BatchPickPageModel.Distributorcode + "+" + BatchPickPageModel.Lot + "+" + BatchPickPageModel.LocationCode, false, false);
            }
            catch (Exception ex)
            {
                ex.DisplayError();
            }
        }


        /// <summary>
        /// Filter Checkboxes
        /// </summary>
        public void OnFilterCheckboxClicked(object sender, EventArgs e)
        {
            // The actual filtering for the checkboxes is done by filterBatchGridItems.
            filterBatchGridItems();
        }

        /// <summary>
        /// Filter All
        /// </summary>
        public void onFilterAllClicked(object sender, EventArgs e)
        {
            // These three filter handlers only delegate, which lets OnChangeMeasurementClicked
            // reuse them directly.
            FilterAll();
        }


        /// <summary>
        /// Filter Picked
        /// </summary>
        public void onFilterPickedCLicked(object sender, EventArgs e)
        {
            FilterPicked();
        }

        /// <summary>
        /// Filter Unpicked
        /// </summary>
        public void onFilterUnpickedCLicked(object sender, EventArgs e)
        {
            FilterUnpicked();
        }

        /// <summary>
        /// On Demand SSCC
        /// </summary>
        private void OnOnDemandSSCCClicked(object sender, EventArgs e)
        {
            // The on-demand SSCC page gets the five-field argument without the measurement, and
            // this push is not wrapped in a try block.
            CoreMethods.PushPageModel<OnDemandSSCCPageModel>(BatchPickPageModel.WhNumber + "+" + BatchPickPageModel.PickListNo + "+" + BatchPickPageModel.Distributorcode +
                "+" + BatchPickPageModel.Lot + "+" + BatchPickPageModel.LocationCode, addToNavigationStack: false, animate: true);
        }


        /// <summary>
        /// Open bulk pick page
        /// </summary>
        private void OnBulkPickClicked(object sender, EventArgs e)
        {
            try
            {
                // If any row is already picked, the bulk pick page opens. Otherwise the batch pick
                // scan page opens. Both receive the same argument, and the return stops a second
                // push.
                if (BatchPickPageModel.PickListDetails.Any(r => r.IsPicked))
                {
                    CoreMethods.PushPageModel<BulkPickPageModel>(TxtStockDenomMeas.Text + "+" + BatchPickPageModel.WhNumber + "+" + BatchPickPageModel.PickListNo +
                        "+" + BatchPickPageModel.Distributorcode + "+" + BatchPickPageModel.Lot + "+" + BatchPickPageModel.LocationCode, false, false);
                    return;
                }

                CoreMethods.PushPageModel<BatchPickScanPageModel>(TxtStockDenomMeas.Text + "+" + BatchPickPageModel.WhNumber + "+" + BatchPickPageModel.PickListNo +
                     "+" + BatchPickPageModel.Distributorcode + "+" + BatchPickPageModel.Lot + "+" + BatchPickPageModel.LocationCode, false, false);
            }
            catch (Exception ex)
            {
                 ex.DisplayError();
            }
        }


        /// <summary>
        /// Select Label
        /// </summary>
        private async void OnSelectLabelClicked(object sender, EventArgs e)
        {
            try
            {
                // Both a null and an empty selection stop here with a prompt instead of opening
                // the label page.
                if (BatchPickDetailsGrid.SelectedItems == null || BatchPickDetailsGrid.SelectedItems.Count == 0)
                {
                    await CoreMethods.DisplayAlert("Select Rows", "Please select a row before continuing.");
                    return;
                }

                // Each selected grid row is flagged IsSelected on the shared detail model before
                // the label page opens, because that page is pushed with no argument. A selected
                // item that is not a PickListDetailModel would make row null and throw on the
                // assignment.
                foreach (var Updaterow in BatchPickDetailsGrid.SelectedItems)
                {
                    var row = Updaterow as PickListDetailModel;
                    row.IsSelected = true;
                }

                await CoreMethods.PushPageModel<LabelSelectionPageModel>();
            }
            catch (Exception ex)
            {
                ex.DisplayError(false);
            }
        }


        /// <summary>
        /// Default Location
        /// </summary>
        private async void OnDefaultLocationClicked(object sender, EventArgs e)
        {
            try
            {
                // The helper is rebuilt only when the default location page returns true. It is
                // first reset to null, so if no default location code was scanned the helper stays
                // null.
                if (await CoreMethods.PushPageModel<DefaultLocationPageModel>(true, true))
                {
                    ExceptionsPicklistHelper = null;

                    if (Constants.DefaultLocationScannedCode != null)
                        ExceptionsPicklistHelper = new ExceptionsPicklistHelper(BatchPickPageModel.WhNumber, BatchPickPageModel.PickListNo, Constants.DefaultLocationScannedCode);
                }
            }
            catch (Exception ex)
            {
                ex.DisplayError();
            }
        }


        /// <summary>
        /// Go Back
        /// </summary>
        public async void OnbackClicked(object sender, EventArgs e)
        {
            using (new HourGlass())
            {
                try
                {
                    // Unsynced rows are looked up in the local PickActivities table. With pending
                    // rows, choosing OK still goes back and Cancel keeps the user on the page;
                    // with none, the page pops without asking.
                    if (await _conn.Table<PickActivities>().AnyAsync(r => r.IsSynced == false))
                        if (!await CoreMethods.DisplayAlert("Syc Data", "You have pending transactions which have not yet Synced. Please wait for some time before clicking back button", Langauge.OK, Langauge.Cancel))
                            return;

                    await CoreMethods.PopPageModel();
                    return;
                }
                catch (Exception ex)
                {
                    ex.DisplayError();
                }
            }
        }

        /// <summary>
        /// Task IsAllPickedAsyncFinished
        /// </summary>
        public async void TaskIsAllPickedAsyncFinished(object sender, EventArgs e)
        {
            using (new HourGlass())
            {
                try
                {
                    // The status becomes Picked regardless of TempReleaseBatch. That flag only
                    // suppresses the notice.
                    BatchPickPageModel.PickListDetailsStatus = PickStatus.Picked;

                    if (BatchPickPageModel.TempReleaseBatch == false)
                        await CoreMethods.DisplayAlert("Alert", Langauge.AllItemsPicked);
                }
                catch (Exception ex)
                {
                    ex.DisplayError();
                }
            }
        }


        /// <summary>
        /// Task IsAllUnPickedAsyncFinished
        /// </summary>
        public async void TaskIsAllUnPickedAsyncFinished(object sender, EventArgs e)
        {
            using (new HourGlass())
            {
                try
                {
                    // This mirrors the all-picked handler: the status is reset to Pending, and the
                    // notice is skipped while TempReleaseBatch is true.
                    BatchPickPageModel.PickListDetailsStatus = PickStatus.Pending;

                    if (BatchPickPageModel.TempReleaseBatch == false)
                        await CoreMethods.DisplayAlert("Alert", Langauge.AllItemsUnPicked);
                }
                catch (Exception ex)
                {
                    ex.DisplayError();
                }
            }
        }


        /// <summary>
        /// Item template of the product summary list
        /// </summary>
        private DataTemplate CreateProductSummaryItemTemplate()
        {
            // The template is created by a factory, so each summary row gets its own Grid with two
            // rows. The first is a 2-unit divider row and the second an auto-height value row,
            // split into six equal star columns.
            return new DataTemplate(() =>
            {
                var grid = new Grid
                {
                    Padding = new Thickness(5, 0, 5, 10),
                    RowSpacing = 1
                };
                // The row background is bound to the item's RowColour, so colour changes on a
                // summary item repaint its row.
                grid.SetBinding(VisualElement.BackgroundColorProperty, "RowColour");

                grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(2) });
                grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

                for (int column = 0; column < 6; column++)
                    grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

                var divider = new Label();
                divider.SetDynamicResource(VisualElement.StyleProperty, "LabelDividerStyle");
                Grid.SetRow(divider, 0);
                Grid.SetColumnSpan(divider, 6);
                grid.Children.Add(divider);

                grid.Children.Add(CreateSummaryValueLabel("fldProductCode", null, 0));
                grid.Children.Add(CreateSummaryValueLabel("fldProductDescription", null, 1));
                // Quantities and weights use fixed-point formats. F0 shows 12.6 as "13", while F3
                // shows 2.5 as "2.500"; PickedQty uses F3 as well.
                grid.Children.Add(CreateSummaryValueLabel("TotalQty", "{0:F0}", 2));
                grid.Children.Add(CreateSummaryValueLabel("TotalWgt", "{0:F3}", 3));
                grid.Children.Add(CreateSummaryValueLabel("PickedQty", "{0:F3}", 4));
                grid.Children.Add(CreateSummaryValueLabel("PickedWgt", "{0:F3}", 5));

                return grid;
            });
        }

        /// <summary>
        /// Value cell of the product summary list
        /// </summary>
        private Label CreateSummaryValueLabel(string path, string stringFormat, int column)
        {
            // MaxLines of 2 wraps long values such as descriptions onto at most two lines within
            // their column.
            var label = new Label
            {
                MaxLines = 2,
                VerticalTextAlignment = TextAlignment.Center
            };

            // A null stringFormat gives a plain binding, as used for the code and description
            // columns.
            label.SetBinding(Label.TextProperty, new Binding(path, stringFormat: stringFormat));
            label.SetDynamicResource(VisualElement.StyleProperty, "LabelMediumStyle");
            // The text colour is bound per item to TextColour, alongside the row's RowColour
            // background.
            label.SetBinding(Label.TextColorProperty, "TextColour");
            Grid.SetRow(label, 1);
            Grid.SetColumn(label, column);

            return label;
        }

		#region SyncfusionTempFix

		public DataGridContextMenuToolbarItems ContextMenuForGridFix()
		{
			// A new, empty toolbar items instance is returned on every call.
			return new DataGridContextMenuToolbarItems();
		}

		/// <summary>
		/// Given an object that is not a VisualContainer, a new container with the sizes below is
		/// returned. Otherwise the passed container is modified in place and returned.
		/// </summary>
		public VisualContainer GetVisualContainerCustomised(object scrollView)
        {
            try
            {
                var visualContainer = scrollView as VisualContainer;

                if (visualContainer == null)
                {
                    return new VisualContainer()
                    {
                        MinimumContentSize = new Size(int.MaxValue, 1),
                        MaximumContentSize = new Size((double)int.MaxValue + 1, 1),
                        LogicalContentSize = new Size(1, 1),
                        ContentSize = new Size(1, 1),
                    };
                }
                else
                {
                    visualContainer.MinimumContentSize = new Size(int.MaxValue, 1);
                    visualContainer.MaximumContentSize = new Size((double)int.MaxValue + 1, 1);
                    visualContainer.LogicalContentSize = new Size(1, 1);
                    visualContainer.ContentSize = new Size(1, 1);
                    return visualContainer;
                }
            }
            catch (Exception ex)
            {

            }

            // This is reached only after an exception was caught and ignored, and it returns a
            // container with default sizes.
            return new VisualContainer();

        }


		/// <summary>
		/// Declares a bool bindable property named ErrorVisibility with a default of false.
		/// </summary>
		public static readonly BindableProperty ErrorVisibilityProperty =
			BindableProperty.Create(
				propertyName: "ErrorVisibility",
				returnType: typeof(bool),
				declaringType: typeof(CustomEntry),
				defaultValue: false);

		#endregion
	}
}
