using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Syncfusion.ListView.XForms;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        private bool m_blnScannerBusy;

        /// <summary>
        /// Bool value specifiying if the page is in receiving blank items mode.
        /// </summary>

        /// <summary>
        /// Bool value specifiying if the page is in site transfer move mode.
        /// </summary>
        private bool m_blnSiteTransfer;

        /// <summary>
        /// Bool value specifiying if the page is in site transfer move mode, and both sites are on the same database.
        /// </summary>
        private bool m_blnSiteTransferSingleDatabase;

        /// <summary>
        /// Bool value specifiying if individual batches are being selected.
        /// </summary>

        /// <summary>
        /// Bool value specifiying if the page has been froozen, meaning the order has been completed or is inactive.
        /// </summary>

        /// <summary>
        /// Tthe default price to use for receiving order details 
        /// </summary>
        private decimal m_decDefaultOrderDetailsUnitPrice;

        /// <summary>
        /// Id of the batch on the incoming side.
        /// </summary>
        private long lngBatchInID;

        /// <summary>
        /// Id of the batch on the outgoing side.
        /// </summary>
        private long lngBatchOutID;

        /// <summary>
        /// Automatically assign a batch if certain criteria are met.
        /// </summary>
        private Batch m_bAutoAssignBatch;

        /// <summary>
        /// Whether purchase order batches are assigned automatically.
        /// </summary>
        private bool m_blnPurchasOrderBatchAutoAssign;

        /// <summary>
        /// When set, an unknown barcode goes straight to the association prompt instead of the
        /// product-not-found handling.
        /// </summary>
        private bool m_blnFastBarcodeAssociation;

        /// <summary>
        /// Is this screen opened in fullscreen mode or not?
        /// </summary>

        /// <summary>
        /// Should scans be cached to save network writes.
        /// </summary>
        private bool m_blnCacheScans;



        /// <summary>
        /// Move selected items to the top of order details list.
        /// </summary>
        private bool m_blnMoveToTopOfList;

        /// <summary>
        /// m_intCartonCountTotal
        /// </summary>

        /// <summary>
        /// Holds Selected Product of items added within this form,
        /// </summary>
        private Product m_pProduct;

        /// <summary>
        /// Popup when adding traceable items.
        /// </summary>

        /// <summary>
        /// Popup when noop orders shows up
        /// </summary>
        private bool m_blnIsNoPO;

        /// <summary>
        /// Location is Received from Location Setup instead of Product Category
        /// </summary>
        private bool m_blnGoodsReceivedLocationFromCategory;

        /// <summary>
        /// Prompt the location whether to be used or not.
        /// </summary>

        /// <summary>
        /// m_intTotal
        /// </summary>

        /// <summary>
        /// m_blnTransactionAdditional
        /// </summary>


        /// <summary>
        /// Whether a printable stock label should be generated when adding a new item.
        /// </summary>

        /// <summary>
        /// Whether a printable stock label should be generated when adding a new item by scanning a barcode.
        /// </summary>


        /// <summary>
        /// The currently selected item's index.
        /// </summary>
        private int m_ItemIndex = -1;

        /// <summary>
        /// The current barcode being processed.
        /// </summary>

        /// <summary>
        /// Whether a popup is being shown or not.
        /// </summary>

        /// <summary>
        /// Whether the product quantity/weight popup is being shown or not.
        /// </summary>

        /// <summary>
        /// Whether the select location popup is being shown or not.
        /// </summary>

        /// <summary>
        /// Whether the batch popup is being shown or not.
        /// </summary>





        /// <summary>
        /// the height of the popup.
        /// </summary>

        /// <summary>
        /// the title of the popups.
        /// </summary>

        /// <summary>
        /// The selected purchase order.
        /// </summary>

        /// <summary>
        /// The selected purchase order number.
        /// </summary>
        private string m_PurchaseOrderNo;

        /// <summary>
        /// The pallet being built; null when PalletCreated is false.
        /// </summary>
        private Pallet m_CurrentPallet;

        /// <summary>
        /// The page is currently creating a pallet.
        /// </summary>
        private bool m_PalletCreated;

        /// <summary>
        /// The list of order details tied to the selected order or newly-added order details.
        /// </summary>
        private ObservableRangeCollection<OrderDetail> m_OrderDetailList;

        /// <summary>
        /// The currently selected order detail.
        /// </summary>
        private OrderDetail m_SelectedOrderDetail;

        /// <summary>
        /// The received quantity of a selected order detail.
        /// </summary>
        private string m_ReceivedQty;

        /// <summary>
        /// The received weight of a selected order detail.
        /// </summary>
        private string m_ReceivedWeight;

        /// <summary>
        /// The number of pieces of a newly-added order detail.
        /// </summary>
        private string m_AddReceivedPieces;

        /// <summary>
        /// The weight of a newly-added order detail.
        /// </summary>
        private string m_AddReceivedWeight;

        /// <summary>
        /// The quantity of a newly-added order detail.
        /// </summary>
        private string m_AddReceivedQty;

        /// <summary>
        /// Whether values are allowed to be overriden.
        /// </summary>
        private bool m_IsOverride;

        /// <summary>
        /// The purchase receival tolerance.
        /// </summary>
        private decimal m_PurchaseOrderTolerance;

        /// <summary>
        /// Whether expiry date is checked or not.
        /// </summary>
        private bool m_ExpiryDateCheck;

        /// <summary>
        /// The selected batch.
        /// </summary>
        private Batch m_SelectedBatch;

        /// <summary>
        /// the batch no of the newly-added batch.
        /// </summary>
        private string m_BatchNo;

        /// <summary>
        /// the list of batches being used.
        /// </summary>
        private List<Batch> m_BatchList;

        /// <summary>
        /// Order Is Halal
        /// </summary>
        private bool m_blnOrderIsHalal;

        private DateTime m_ProdDate;

        private DateTime m_ExpDate;

        private DateTime m_PackingDate;

        private DateTime m_ExpiryDate;

        /// <summary>
        /// Runs on the scanner's callback; a scan that arrives while m_blnScannerBusy is set is
        /// dropped, not queued, so a second scan during a slow lookup is lost rather than processed
        /// twice. The flag is cleared in finally so a failing scan never leaves the scanner locked.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    // Processes the barcode
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// Shows the loading screen, parses the scan and routes it: traceable pallets start a
        /// pallet, other traceable scans are cached or processed at once, and non-traceable scans
        /// either go straight through with EANQty or open the non-traceable popup. ScreenFinished
        /// always runs, including after an error.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // Open loading screen
                await ScreenLoading("Please wait");
                int intBarcodeLength = strBarcode.Length;

                // Processes the scanned barcode
                ProductBarcodeEntity pbeParsedBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);

                // Checks if the barcode was processed successfully
                if (pbeParsedBarcode != null)
                {
                    // CurrentBarcode is kept on the page because the popups and the manual
                    // commands work on it after this method returns.
                    CurrentBarcode = pbeParsedBarcode;
                    m_pProduct = App.Database.GetProduct(CurrentBarcode.ProductCode, true);
                    if (CurrentBarcode.ProductTraceble)
                    {
                        // Checks if the barcode belongs to a pallet
                        if (CurrentBarcode.IsPallet)
                        {
                            // Checks if a pallet has already been created, otherwise process pallet
                            if (!PalletCreated)
                            {
                                // Only one pallet can be built at a time; a pallet barcode while
                                // PalletCreated is set is rejected.
                                await ProcessPalletRemote(CurrentBarcode);
                            }
                            else
                            {
                                throw new AlertException("Pallet is already being created!");
                            }
                        }
                        else
                        {
                            // Check if caching is enabled
                            if (m_blnCacheScans)
                            {
                                await CacheScan(CurrentBarcode);
                            }
                            else
                            {
                                await ProcessBarcode(CurrentBarcode);
                            }
                        }
                    }
                    else
                    {
                        if (AppSettings.Instance.GoodsReceivedNonTraceableDefaultScan)
                        {
                            // A barcode quantity of 0 or 1 both give an EANQty of 1. For example,
                            // a barcode carrying 12 gives "12", and one carrying 0 gives "1".
                            if (CurrentBarcode.ProductQty > 1)
                            {
                                EANQty = CurrentBarcode.ProductQty.ToString();
                            }
                            else
                            {
                                EANQty = "1";
                            }

                            if (AppSettings.Instance.NonTraceablePerTransaction)
                            {
                                await ProcessNonTraceablePerTransaction(CurrentBarcode);
                            }
                            else
                            {
                                await ProcessNonTraceable(CurrentBarcode);
                            }
                        }
                        else
                        {
                            // Unlike the default-scan path, EANQty is left unchanged here when the
                            // barcode quantity is 1 or less, so the popup can show the previous
                            // value.
                            if (CurrentBarcode.ProductQty > 1)
                            {
                                EANQty = CurrentBarcode.ProductQty.ToString();
                            }
                            // Popup 6 is the non-traceable quantity popup.
                            PopupShow(6);//"NonTraceable"
                        }
                    }
                }
                else
                {
                    throw new AlertException("Invalid Barcode. Please download data if needed.");
                }
            }
            catch (ProductNotFoundException pnfeEx)
            {
                // An unknown barcode goes to the association prompt only when fast association is
                // on and the operator is a master or all users may associate; otherwise the user
                // is told to see a supervisor.
                if (m_blnFastBarcodeAssociation)
                {
                    if (AppSettings.Instance.Operator.OperatorMaster || AppSettings.Instance.AllowAllUsersToAssociate)
                    {
                        // The supplier code is null when no order is selected, because of the
                        // null-conditional.
                        await PromptAssociate(strBarcode, strSymbolName, SelectedPurchaseOrder?.SupplierCode);
                    }
                    else
                    {
                        await Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                    }
                }
                else
                {
                    await ProductNotFound(pnfeEx, strBarcode, strSymbolName, SelectedPurchaseOrder?.SupplierCode);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing the barcode!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }


        /// <summary>
        /// Saves the changes to the selected order.
        /// </summary>
        public Command SaveCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        // Update Order Temperature
                        SelectedPurchaseOrder.OrderTemperature = Converters.ConvertToDecimal(Temperature);

                        // Update Order IsHalal
                        SelectedPurchaseOrder.OrderIsHalal = OrderIsHalal;

                        // Alert the user if no rows were updated
                        if (DBSQLOrder.UpdateOrder(MyDeclaration.SQLConnectionString, SelectedPurchaseOrder) < 1)
                        {
                            throw new AlertException("Unable to update the order!");
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured updating order!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                        // The popup closes whether or not the save succeeded.
                        IsPopup = false;
                    }
                });
            }
        }

        /// <summary>
        /// Creates the current pallet in the database.
        /// </summary>
        public Command CreatePalletCommand
        {
            // The same command both creates and finishes a pallet, chosen by PalletCreated. On any
            // error the catch clears PalletCreated, so the button goes back to create even if a
            // pallet row already exists.
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        if (!PalletCreated)
                        {
                            long lngPalletLocationID = 0;
                            string strPalletLocationDescription = "N/A";
                            if (SelectedPalletLocation != null)
                            {
                                lngPalletLocationID = SelectedPalletLocation.PalletLocationID;
                                strPalletLocationDescription = SelectedPalletLocation.PalletLocationDescription;
                            }

                            // Validates if there is a selected purchase order.
                            if (SelectedPurchaseOrder == null)
                            {
                                throw new AlertException("Please select a Purchase Order!");
                            }
                            // Validates that the order details of the selected purchase order have been loaded.
                            if (OrderDetailList == null)
                            {
                                throw new AlertException("No Order Details available in this Purchase Order!");
                            }

                            // Creates a new pallet and insert it to the database.
                            CurrentPallet = new Pallet
                            {
                                PalletQuantity = 0,
                                PalletWeight = 0.0m,
                                PalletTotalQuantity = 0,
                                PalletTotalWeight = 0.0m,
                                PalletState = false,
                                PalletDateTime = DateTime.Now,
                                OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                                PalletProductCode = "",
                                PalletProductDescription = "",
                                PalletLocationID = lngPalletLocationID,
                                PalletLocationDescription = strPalletLocationDescription,
                                PalletNote = SelectedPurchaseOrder.OrderNumber + " - " + SelectedPurchaseOrder.SupplierName,
                                PalletCompleted = false,
                                BatchID = "",
                                BayCode = ""
                            };
                            // InsertPalletAsync returns -1 on failure; on success that id becomes
                            // PalletID and is shown on the button.
                            PalletNo = await DBSQLPallet.InsertPalletAsync(MyDeclaration.SQLConnectionString, CurrentPallet);

                            // If a pallet has been returned from the database, store it to the CurrentPallet variable,
                            // else store an empty pallet.
                            if (PalletNo != -1)
                            {
                                CurrentPallet.PalletID = PalletNo;
                                CreatePallet = string.Format("({0})\nComplete", PalletNo);
                                PalletCreated = true;
                            }
                            else
                            {
                                PalletCreated = false;
                                await Error("Error", "Pallet not created!", "OK");
                            }

                            // SavePalletID runs even when the insert failed and PalletNo is -1.
                            await SavePalletID();

                            // In cache mode each pallet is recorded locally once, keyed by
                            // PalletID, so cached scans can be linked to it when uploaded.
                            if (m_blnCacheScans)
                            {
                                CachePallet cpPallet = m_lstCachePallets.FirstOrDefault(p => p.PalletID == CurrentPallet.PalletID);

                                if (cpPallet == null)
                                {
                                    cpPallet = new CachePallet
                                    {
                                        PalletID = CurrentPallet.PalletID,
                                        OrderID = SelectedPurchaseOrder.OrderID,
                                    };

                                    m_lstCachePallets.Add(cpPallet);

                                    await App.Database.CachePallet(cpPallet);
                                }
                            }
                        }
                        else
                        {
                            // The saved pallet id is released before the finish prompt, so it is
                            // released even if the user answers No.
                            await UnSavePalletID();

                            // Finish pallet.
                            if (m_blnCacheScans)
                            {
                                // Ask user if they really want to finish the pallet.
                                if (await Alert("Alert", "Are you sure you wish to finish this pallet?", "Yes", "No"))
                                {
                                    CurrentPallet = null;
                                    CreatePallet = "Create Pallet";
                                    PalletCreated = false;
                                    PalletNo = -1;
                                }
                            }
                            else
                            {
                                // Checks if the pallet has any item.
                                if (DBSQLPallet.GetPalletAmount(MyDeclaration.SQLConnectionString, CurrentPallet.PalletID) > 0)
                                {
                                    // If there is an item, ask user if they really want to finish the pallet.
                                    if (await Alert("Alert", "Are you sure you wish to complete this pallet?", "Yes", "No"))
                                    {
                                        // Marks the pallet as complete.
                                        if (await DBSQLPallet.MarkPalletAsCompleteAsync(MyDeclaration.SQLConnectionString, CurrentPallet, PalletUseByCartonExp) < 1)
                                        {
                                            throw new AlertException("Pallet was not completed!");
                                        }

                                        // Prints the pallet.
                                        if (GoodsReceivedPrintPalletOnComplete)
                                        {
                                            if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                                            {
                                                if (DBSQLMobileLabelPrinter.PrintPallet(MyDeclaration.SQLConnectionString, CurrentPallet, "PalletLabel") < 1)
                                                {
                                                    throw new AlertException("Pallet was not printed!");
                                                }
                                            }
                                        }

                                        // Clears the values of the current pallet.
                                        CurrentPallet = null;
                                        CreatePallet = "Create Pallet";
                                        PalletCreated = false;
                                        PalletNo = -1;
                                    }
                                }
                                else
                                {
                                    if (await Alert("Alert", "There are no cartons on this pallet, do you wish to remove it?", "Yes", "No"))
                                    {
                                        // Removes the pallet
                                        if (await DBSQLPallet.DeletePallet(MyDeclaration.SQLConnectionString, CurrentPallet.PalletID) < 1)
                                        {
                                            throw new AlertException("Pallet was not deleted!");
                                        }

                                        // Clears the values of the current pallet
                                        CurrentPallet = null;
                                        CreatePallet = "Create Pallet";
                                        PalletCreated = false;
                                        PalletNo = -1;

                                    }

                                }
                            }

                            // Clear pallet details
                            ListPalletDetails = new List<Dictionary<string, string>>();
                        }
                    }
                    catch (Exception ex)
                    {
                        PalletCreated = false;
                        await ManageExceptions(ex, "An error has occured creating a new pallet!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Clears the quantity and weight of the selected order detail.
        /// </summary>
        public Command ClearCommand
        {
            get
            {
                return new Command(async () =>
                {
                    await ScreenLoading("Please Wait ...");
                    try
                    {
                        // Ask user if they are sure they want to clear the current quantity
                        if (await Alert("Confirmation", "Are you sure you want to clear? This action cannot be undone.", "Yes", "No"))
                        {
                            // If no ordedetail exists in the index throw an alert
                            if (OrderDetailList[ItemIndex] == null)
                            {
                                throw new AlertException("Order detail to be cleared cannot be found!");
                            }

                            // The clear runs in one SQL transaction so the order detail reset and
                            // the pallet re-read commit together or roll back together. Cached
                            // scans are deleted before the transaction starts its work and are not
                            // restored by a rollback.
                            using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                            {
                                scConnection.Open();
                                using (SqlTransaction stTransaction = scConnection.BeginTransaction("ClearReceivalItem"))
                                {
                                    try
                                    {
                                        // Delete cached scans of the item being cleared.
                                        if (m_blnCacheScans)
                                        {
                                            await ClearOrderDetailCacheData(OrderDetailList[ItemIndex]);
                                        }
                                        // SITE TRANSFER
                                        if (m_blnSiteTransfer)
                                        {
                                            // The last argument to ClearReceivalItem is false only
                                            // for a site transfer where both sites share one
                                            // database; every other case passes true.
                                            if (m_blnSiteTransferSingleDatabase)
                                            {
                                                // Clear Both Order Detail .
                                                OrderDetailList[ItemIndex] = DBSQLOrder.ClearReceivalItem(scConnection, stTransaction, SelectedPurchaseOrder, OrderDetailList[ItemIndex], false);
                                            }
                                            else
                                            {
                                                OrderDetailList[ItemIndex] = DBSQLOrder.ClearReceivalItem(scConnection, stTransaction, SelectedPurchaseOrder, OrderDetailList[ItemIndex], true);
                                            }
                                        }
                                        // OTHERWISE
                                        else
                                        {
                                            OrderDetailList[ItemIndex] = DBSQLOrder.ClearReceivalItem(scConnection, stTransaction, SelectedPurchaseOrder, OrderDetailList[ItemIndex], true);
                                        }

                                        // Get the pallet and update characteristics - Quantity, Weight, etc
                                        if (PalletCreated)
                                        {
                                            // The pallet is re-read inside the same transaction so
                                            // its totals reflect the cleared quantities; if it no
                                            // longer exists the page drops back to the no-pallet
                                            // state.
                                            var objNewPallet = await DBSQLPallet.GetPalletAsync(scConnection, stTransaction, PalletNo);
                                            if (objNewPallet != null)
                                            {
                                                CurrentPallet = objNewPallet;
                                            }
                                            else
                                            {
                                                CurrentPallet = null;
                                                CreatePallet = "Create Pallet";
                                                PalletCreated = false;
                                                PalletNo = -1;
                                            }
                                        }

                                        // Update charateristics - PromptedExceeded (Prevent Prompt popups)
                                        OrderDetailList[ItemIndex].OrderDetailPromptedExceed = false;

                                        // Set Item as changed (Update data) 
                                        SetAsChanged(OrderDetailList[ItemIndex]);

                                        // Commit comes last, after the list entry has already been
                                        // replaced in memory; a failure before this point rolls
                                        // back the database but leaves the in-memory row as
                                        // returned by ClearReceivalItem.
                                        stTransaction.Commit();
                                    }
                                    catch (Exception ex)
                                    {
                                        try
                                        {
                                            stTransaction.Rollback();
                                        }
                                        catch (Exception exRb)
                                        {
                                            await Error("Server Error", exRb.Message, "OK");
                                        }
                                        await Error("Error", ex.Message, "OK");
                                    }
                                }
                                scConnection.Close();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured clearing a line item!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// show the popup for editing received qty and weight.
        /// </summary>
        public Command EditCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        PopupShow(1);
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// show the popup for editing received qty and weight.
        /// </summary>
        public Command SelectBatchCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        PopupShow(3);
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Opens the print popup for the selected line with the print count defaulting to the
        /// received quantity. The fractional part is cut off, and a quantity of 0 is raised to 1 so
        /// at least one label prints.
        /// </summary>
        public Command<object> PrintOrderDetailCommand
        {
            get
            {
                return new Command<object>(async (obj) =>
                {
                    try
                    {
                        SfListView sfListView = obj as SfListView;

                        if (OrderDetailList[ItemIndex] == null)
                        {
                            throw new AlertException("Order detail to be edited cannot be found!");
                        }
                        SelectedOrderDetail = OrderDetailList[ItemIndex];
                        PrintQty = (int)SelectedOrderDetail.OrderDetailQtyReceived;
                        if (PrintQty == 0)
                        {
                            PrintQty = 1;
                        }
                        PopupShow(8); //"PrintStockLabel"

                        // Closes the swipe menu on the list row that raised the command; this
                        // expects the command parameter to be the SfListView.
                        sfListView.ResetSwipe(false);

                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured editing line item!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        public Command PrintStockLabelCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        SelectedOrderDetail = OrderDetailList[ItemIndex];
                        await PrintStockLabel(SelectedOrderDetail.ProductCode, "StockLabel", PrintQty);
                        // The count goes back to 1 after printing so the next popup does not reuse
                        // it.
                        PrintQty = 1;
                        IsPopup = false;
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured editing line item!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Does nothing when mobile printing is off. Errors are reported here and not rethrown, so
        /// callers continue after a failed print.
        /// </summary>
        private async Task PrintStockLabel(string strID, string strLabelName, int intPrintQty = 1)
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable)
                {
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileStockLabelPrinterID, strID, strLabelName, intPrintQty) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!", true);
            }
        }

        /// <summary>
        /// show the popup for editing received qty and weight.
        /// </summary>
        public Command EditOrderDetailCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {
                        // Checks if an order detail is selected
                        if (OrderDetailList[ItemIndex] == null)
                        {
                            throw new AlertException("Order detail to be edited cannot be found!");
                        }

                        SelectedOrderDetail = OrderDetailList[ItemIndex];
                        ReceivedQty = SelectedOrderDetail.OrderDetailQtyReceived.ToString();
                        ReceivedWeight = SelectedOrderDetail.OrderDetailQtyWeightReceived.ToString();
                        PopupTitle = SelectedOrderDetail.ProductDescription;

                        PopupShow(2);
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured editing line item!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Updates the order detail with the new quantity and weight.
        /// </summary>
        public Command UpdateOrderDetailCommand
        {
            get
            {
                return new Command(async () =>
                {
                    try
                    {

                        // Validates that the received quantity and weight is overridable.
                        if (IsOverride)
                        {
                            // Shows a prompt if the received quantity is an invalid value.
                            if (Converters.ConvertToDecimal(ReceivedQty) == -1)
                            {
                                throw new AlertException("Received Quantity is invalid!");
                            }

                            // Shows a prompt if the received weight is an invalid value.
                            if (Converters.ConvertToDecimal(ReceivedWeight) == -1)
                            {
                                throw new AlertException("Received Weight is invalid!");
                            }

                            // Checks if an order detail is selected
                            if (OrderDetailList[ItemIndex] == null)
                            {
                                throw new AlertException("Order detail to be edited cannot be found!");
                            }

                            // Create a copy of the order detail
                            OrderDetail tempOrderDetail = OrderDetailList[ItemIndex].Clone();
                            tempOrderDetail.OrderDetailQtyReceived = Converters.ConvertToDecimal(ReceivedQty);
                            tempOrderDetail.OrderDetailQtyWeightReceived = Converters.ConvertToDecimal(ReceivedWeight);

                            // Alert the user if no rows were updates
                            if (DBSQLOrderDetail.UpdateOrderDetail(MyDeclaration.SQLConnectionString, tempOrderDetail) < 1)
                            {
                                throw new AlertException("Unable to update OrderDetail row!");
                            }

                            // Log the adjustment (qty and weight).
                            DBSQLLog.LogAdjustQtyWgt(OrderDetailList[ItemIndex], tempOrderDetail);

                            await Alert("Alert", "Order Detail (" + OrderDetailList[ItemIndex].ProductDescription + ") Updated!", "OK");

                            // Update the selected order detail with the new quantity and weight
                            OrderDetailList[ItemIndex] = tempOrderDetail;

                            // Set Item as changed (Update data) 
                            SetAsChanged(OrderDetailList[ItemIndex]);
                        }
                        else
                        {
                            await Error("Error", "The total recieved quantity and weight for " + OrderDetailList[ItemIndex].ProductDescription + " cannot be overrided!", "OK");
                        }
                    }
                    catch (OverflowException ofex)
                    {
                        await ManageExceptions(ofex, "The numeric value entered exceeds the acceptable amount, Please enter a smaller value.", true);
                    }
                    catch (Exception ex)
                    {
                        await ManageExceptions(ex, "An error has occured updating line item!", true);
                    }
                    finally
                    {
                        ScreenFinished();
                    }
                });
            }
        }

        /// <summary>
        /// Adds a new carton (order detail row) to the order detail list.
        /// </summary>
        public Command AddCartonCommand { get; }

        /// <summary>
        /// Gets the selected pallet location.
        /// </summary>
        public Command LocationCommand { get; }

        /// <summary>
        /// Adds a new non-traceable to the order detail list.
        /// </summary>
        public Command NonTraceableCommand { get; }
        /// <summary>
        /// Turns off the command's CanExecute while it runs so the button cannot start a second
        /// run, and closes the popup first, so a popup the processing opens (batch, weight) stays
        /// open. It is async void, so errors must be handled here.
        /// </summary>
        private async void NonTraceableQty()
        {
            try
            {
                m_blnNonTraceableCommandCanExecute = false;
                NonTraceableCommand.ChangeCanExecute();
                IsPopup = false;

                if (AppSettings.Instance.NonTraceablePerTransaction)
                {
                    await ProcessNonTraceablePerTransaction(CurrentBarcode);
                }
                else
                {
                    await ProcessNonTraceable(CurrentBarcode);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing non-traceable barcode!", true);
            }
            finally
            {
                m_blnNonTraceableCommandCanExecute = true;
                NonTraceableCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// Adds a new non-traceable to the order detail list manually.
        /// </summary>
        public Command NonTraceableManualQtyCommand { get; }

        /// <summary>
        /// Processes the selected line's product code as if it had been scanned with no symbology.
        /// The index is checked against the list bounds first, because the other commands index the
        /// list without a check.
        /// </summary>
        private async void NonTraceableManualQty()
        {
            try
            {
                m_blnNonTraceableManualQtyCommandCanExecute = false;
                NonTraceableManualQtyCommand.ChangeCanExecute();

                // Check if index is valid
                if (ItemIndex < 0 || ItemIndex >= OrderDetailList.Count)
                {
                    throw new AlertException("Item Index not found!");
                }

                // Parse the barcode.
                CurrentBarcode = BarcodeHelper.ParseBarcode(OrderDetailList[ItemIndex].ProductCode, "", true);

                // Process as a non-traceable (manual)
                if (AppSettings.Instance.NonTraceablePerTransaction)
                {
                    await ProcessNonTraceablePerTransaction(CurrentBarcode);
                }
                else
                {
                    await ProcessNonTraceable(CurrentBarcode);
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing non-traceable!", true);
            }
            finally
            {
                m_blnNonTraceableManualQtyCommandCanExecute = true;
                NonTraceableManualQtyCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// The guard flag and ChangeCanExecute keep the command from starting again while the
        /// confirmation or completion is still running.
        /// </summary>
        public Command CompleteOrderCommand { get; }

        /// <summary>
        /// Complete the current order.
        /// </summary>
        private async void PromptCompleteOrder()
        {
            await ScreenLoading("Loading...");
            try
            {
                m_blnCompleteOrderCommandCanExecute = false;
                CompleteOrderCommand.ChangeCanExecute();

                if (await Alert("Complete Order", "Do you wish to complete the order?", "Yes", "No"))
                {
                    await CompleteOrder();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Unable to complete order, an error occured!", true);
            }
            finally
            {
                ScreenFinished();
                m_blnCompleteOrderCommandCanExecute = true;
                CompleteOrderCommand.ChangeCanExecute();
            }
        }

        /// <summary>
        /// With caching on, the order is only completed or made inactive if every cached scan
        /// uploaded, and the cache is deleted before those steps so a later retry cannot upload it
        /// a second time. UpdateRecievedQtyWgt still runs when the upload fails, and the success
        /// alert and page pop happen only when blnFinish stays true.
        /// </summary>
        private async Task CompleteOrder()
        {
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();
                try
                {
                    // Without caching this stays true, so the online path always shows the
                    // completion alert and leaves the page.
                    bool blnFinish = true;

                    if (m_blnCacheScans)
                    {
                        // Upload Cached Orders.
                        blnFinish = await UploadCacheData();

                        if (blnFinish)
                        {
                            // Delete Cached Orders.
                            await DeleteCacheData();

                            // If Yes, complete order.
                            if (m_blnCacheScansCompleteOrder)
                            {
                                // The flag passed is the same one tested, so this always passes
                                // true.
                                DBSQLOrder.Complete(scConnection, SelectedPurchaseOrder.OrderID, m_blnCacheScansCompleteOrder);
                            }

                            // If Yes, inactivate order.
                            if (m_blnCacheScansOrderInactive)
                            {
                                DBSQLOrder.Inactive(scConnection, SelectedPurchaseOrder.OrderID, m_blnCacheScansOrderInactive);
                            }
                        }

                        await DBSQLOrder.UpdateRecievedQtyWgt(scConnection, SelectedPurchaseOrder.OrderID);
                    }
                    else
                    {
                        // Complete Purchase Order - Online Scans
                        if (m_blnCompleteOrder)
                        {
                            DBSQLOrder.Complete(scConnection, SelectedPurchaseOrder.OrderID, true);
                        }

                        // Inactive Purchase Order - Online Scans
                        if (m_blnOrderInactive)
                        {
                            DBSQLOrder.Inactive(scConnection, SelectedPurchaseOrder.OrderID, true);
                        }

                        //Change Received Location
                        if (IsCyreBex && SelectedPalletLocation != null)
                        {
                            // The received location is only changed when a pallet location has
                            // been selected.
                            DBSQLOrder.UpdateReceivedLocation(scConnection, SelectedPurchaseOrder.OrderID, SelectedPalletLocation.PalletLocationDescription);
                        }
                    }

                    // Pallet Complete ? Unsave : nothing
                    await UnSavePalletID();

                    // Update UI (Give User Indictation)
                    if (blnFinish)
                    {
                        await Alert("Complete Order", "Order has been completed!", "Ok");
                        await CoreMethods.PopPageModel("REFRESH");
                    }
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }

        public Command TraceableManualQtyCommand { get; }

        /// <summary>
        /// Sets the entered serial as both the external serial and the full barcode of
        /// CurrentBarcode before processing, so CurrentBarcode must already hold a parsed scan. The
        /// input is cleared only on success so the user can fix it and try again.
        /// </summary>
        private async void TraceableManualQty()
        {
            try
            {
                m_blnTraceableManualQtyCommandCanExecute = false;
                TraceableManualQtyCommand.ChangeCanExecute();

                // Validate serial no
                if (string.IsNullOrWhiteSpace(ExternalSerialNo))
                {
                    throw new AlertException("Serial No is invalid!");
                }

                // Update current barcode data.
                CurrentBarcode.ProductExternalSerialNo = ExternalSerialNo;
                CurrentBarcode.FullBarcode = ExternalSerialNo;

                // Process the barcode.
                await ProcessExternalSerial(CurrentBarcode.ProductCode, CurrentBarcode.ProductExternalSerialNo);

                // Clean-up
                ExternalSerialNo = "";
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing traceable!", true);
            }
            finally
            {
                m_blnTraceableManualQtyCommandCanExecute = true;
                TraceableManualQtyCommand.ChangeCanExecute();
            }
        }

        public Command TraceableManualSerialCommand { get; }

        /// <summary>
        /// Same as TraceableManualQty but takes the product from the selected list line instead of
        /// from CurrentBarcode.
        /// </summary>
        private async void TraceableManualSerial()
        {
            try
            {
                m_blnTraceableManualSerialCommandCanExecute = false;
                TraceableManualSerialCommand.ChangeCanExecute();

                // Validate serial no
                if (string.IsNullOrWhiteSpace(ExternalSerialNo))
                {
                    throw new AlertException("Serial No is invalid!");
                }
                string strProductCode = OrderDetailList[ItemIndex].ProductCode;

                // Process the barcode.
                await ProcessExternalSerial(strProductCode, ExternalSerialNo);

                // Clean-up
                ExternalSerialNo = "";
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured processing traceable!", true);
            }
            finally
            {
                m_blnTraceableManualSerialCommandCanExecute = true;
                TraceableManualSerialCommand.ChangeCanExecute();
            }
        }


        public Command ProcessNonTraceableNoSerialCommand { get; }
    }
}
