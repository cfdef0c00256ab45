/*
 * Manages the locally cached goods-received scans for a purchase order: it clears one line's
 * cache, pushes every cached scan to SQL Server, and links unknown barcodes to products. The
 * in-memory lists m_lstCacheOrderDetails, m_lstCacheTransactions and m_lstCachePallets mirror the
 * local App.Database cache, and ClearOrderDetailCacheData and the duplicate handling in
 * UploadCacheData update both sides together. The upload checks for duplicates first, then
 * bulk-inserts per order line into several server tables, then completes pallets. Transactions go
 * in first because the server-assigned transaction IDs feed every other row. The shared DataTable
 * fields are reused and cleared for each order line. PromptAssociate asks the user to pick a
 * product, then hands off either to a search page or to AssociateBarcode before re-running the
 * scan.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Essentials;

using FreshMvvm;

using Valtatia.PCS.Mobile.Databases;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Interfaces;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel
        : BasePageModel,
            IBarcodeListener
    {
        #region Constructors

        #endregion Constructors

        #region Methods

        #region Override

        #endregion

        #region Standard

        /// <summary>
        /// Resets one purchase order line to nothing received, both in the local cache and on the
        /// displayed OrderDetail. If no cache entry matches, only the displayed quantities are
        /// zeroed. Errors are passed to ManageExceptions and are not rethrown.
        /// </summary>
        public async Task ClearOrderDetailCacheData(OrderDetail odOrderDetail)
        {
            try
            {
                CacheOrderDetail codToClear = m_lstCacheOrderDetails
                    .FirstOrDefault(o => o.OrderDetailID == odOrderDetail.OrderDetailID);

                if (codToClear != null)
                {
                    // Copied with ToList so that removing items from m_lstCacheTransactions inside
                    // the loop does not change the sequence being enumerated.
                    var toRemove = m_lstCacheTransactions
                        .Where(t => t.CacheOrderDetailID == codToClear.CacheOrderDetailID).ToList();

                    foreach (CacheTransaction ctToRemove in toRemove)
                    {
                        // The row is removed from the local database before it is dropped from
                        // memory, so the two stay aligned transaction by transaction.
                        await App.Database.RemoveCacheTransaction(ctToRemove);
                        m_lstCacheTransactions.Remove(ctToRemove);
                    }

                    // The cached totals are zeroed and saved back so the cleared state survives a
                    // reload of the cache.
                    codToClear.OrderDetailQtyReceived = 0;
                    codToClear.OrderDetailQtyWeightReceived = 0;
                    await App.Database.CacheOrderDetail(codToClear);
                }

                // These run even when no cache entry was found, so the screen always shows zero
                // afterwards.
                odOrderDetail.OrderDetailQtyReceived = 0;
                odOrderDetail.OrderDetailQtyWeightReceived = 0;
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
            }
        }

        /// <summary>
        /// Returns true only when every step finishes. It returns false if the user aborts at the
        /// duplicate prompt or if any exception is raised; exceptions are reported through
        /// ManageExceptions. ScreenFinished runs in all of these cases because it sits in the outer
        /// finally.
        /// </summary>
        public async Task<bool> UploadCacheData()
        {
            await ScreenLoading("Uploading...");

            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        // Starts with the pallets already in the cache. Pallet IDs found on
                        // uploaded transactions are added later, and every pallet in this list is
                        // completed at the end.
                        List<long> lstPallets = new List<long>();
                        lstPallets.AddRange(m_lstCachePallets.Select(x => x.PalletID));

                        DataTable dtTransactionResults = new DataTable();
                        DataTable dtKillResults = new DataTable();
                        // Stays -1 unless kill numbering is enabled (m_lngKillStartvalue > -1). In
                        // that case one starting number is fetched before any inserts and is then
                        // advanced once per kill row across all order lines.
                        long lngIncrementKillNo = -1;
                        if (m_lngKillStartvalue > -1)
                        {
                            lngIncrementKillNo = DBSQLKill.GetIncrementedStartKillNo(scConnection);
                        }
                        #region SQL BULK INSERT TRANSACTIONS  

                        // Only scans linked to a cache order detail are sent for the server-side
                        // duplicate check.
                        List<string> lstBarcodes = m_lstCacheTransactions.Where(t =>
                            t.CacheOrderDetailID != Guid.Empty).Select(t => t.fldExternalSerial).ToList(); 

                        if (lstBarcodes.Count > 0)
                        {
                            List<string> lstDuplicateScans = DBSQLTransaction.CheckTransactionBarcodes(scConnection, lstBarcodes);

                            if (lstDuplicateScans.Count > 0)
                            {
                                
                                // Gathers every cached scan whose serial the server reported as
                                // already present. These feed both the message and the removal
                                // below.
                                List<CacheTransaction> lstCacheTransactionsDuplicates = m_lstCacheTransactions
                                    .Where(t => lstDuplicateScans.Contains(t.fldExternalSerial)).ToList();

                                int cntQty = lstCacheTransactionsDuplicates.Count();
                                decimal sumWeight = lstCacheTransactionsDuplicates.Sum(t => t.fldTransactionNetWeight);

                                // Example: two duplicates weighing 10.5 and 12.0 produce "Total
                                // Qty: 2" and "Total Weight: 22.5", followed by one "Scan n :
                                // serial" line per duplicate.
                                string dups = "Total Qty: " + cntQty.ToString() + "\nTotal Weight: " + sumWeight.ToString() + "\n\n";
                                foreach (CacheTransaction ctInnerEmptyTransaction in lstCacheTransactionsDuplicates)
                                {

                                    dups += "Scan " + ctInnerEmptyTransaction.ScanOrder + " : " + ctInnerEmptyTransaction.fldExternalSerial + "\n";
                                }

                                // Choosing Upload removes the duplicates and carries on; choosing
                                // Abort returns false before anything is written to the server.
                                if (await YesNoError("Duplicated Barcodes",
                                        "Do you wish to upload? Duplicate barcodes will be excluded.\n\nThe following barcodes already exist:\n\n" + dups,
                                        "Upload", "Abort"))
                                {

                                    // Each duplicate is taken off its line's received totals. For
                                    // example, a line with 5 received and 60 weight, losing one
                                    // scan of qty 1 and weight 12, becomes 4 and 48. The new
                                    // totals are copied onto the displayed OrderDetail and saved,
                                    // and the scan is deleted from the local database.
                                    foreach (CacheTransaction ctInnerEmptyTransaction in m_lstCacheTransactions.Where(t => lstDuplicateScans.Contains(t.fldExternalSerial)))
                                    {
                                        CacheOrderDetail codOrderDetail = m_lstCacheOrderDetails
                                            .FirstOrDefault(c => c.CacheOrderDetailID == ctInnerEmptyTransaction.CacheOrderDetailID);

                                        codOrderDetail.OrderDetailQtyWeightReceived -= ctInnerEmptyTransaction.fldTransactionNetWeight;
                                        codOrderDetail.OrderDetailQtyReceived -= ctInnerEmptyTransaction.ProductQty;
                                        OrderDetail odOrderDetail = OrderDetailList.FirstOrDefault(od => od.OrderDetailID == codOrderDetail.OrderDetailID);
                                        odOrderDetail.OrderDetailQtyWeightReceived = codOrderDetail.OrderDetailQtyWeightReceived;
                                        odOrderDetail.OrderDetailQtyReceived = codOrderDetail.OrderDetailQtyReceived;

                                        await App.Database.CacheOrderDetail(codOrderDetail);
                                        await App.Database.RemoveCacheTransaction(ctInnerEmptyTransaction);

                                    }

                                    // The in-memory list is not edited inside the loop above
                                    // because that loop is enumerating it. It is reloaded from the
                                    // local database afterwards, so the removed scans are gone
                                    // before the bulk inserts read it.
                                    m_lstCacheTransactions = await App.Database.GetCacheTransactionsByOrder(SelectedPurchaseOrder.OrderID);
                                    CalculateTotal();
                                }
                                else
                                {
                                    return false;
                                }
                            }
                        }

                        // ADD TRANSACTION INFO.
                        foreach (CacheOrderDetail codOrderDetail in m_lstCacheOrderDetails)
                        {
                            #region SQL Server Server Bulk Insert setup

                            // These tables are shared fields reused for every order line. Clearing
                            // them here stops rows from the previous line from being inserted
                            // again.
                            m_dtTransactions.Clear();
                            m_dtXStock.Clear();
                            m_dtReceiveOrder.Clear();
                            m_dtMobilePrinting.Clear();
                            m_dtTransactionAdditional.Clear();
                            m_dtPalletDetails.Clear();
                            m_dtKills.Clear();

                            dtTransactionResults.Clear();
                            dtKillResults.Clear();

                            #endregion

                            // Builds one TRANSACTION row per cached scan of this line, copying the
                            // cached fields column for column.
                            foreach (CacheTransaction ctTransaction in m_lstCacheTransactions.Where(t => t.CacheOrderDetailID == codOrderDetail.CacheOrderDetailID))
                            {
                                #region INSERT Transactions
                                DataRow dr = m_dtTransactions.NewRow();

                                dr["fldProductCode"] = ctTransaction.fldProductCode;
                                dr["fldGradeCode"] = ctTransaction.fldGradeCode;
                                dr["fldTransactionFresh"] = ctTransaction.fldTransactionFresh;
                                dr["fldPackageCode"] = ctTransaction.fldPackageCode;
                                dr["fldTransactionDateTime"] = ctTransaction.fldTransactionDateTime;
                                dr["fldTransactionExpiryOffset"] = ctTransaction.fldTransactionExpiryOffset;
                                dr["fldTransactionExpiryDate"] = ctTransaction.fldTransactionExpiryDate;
                                dr["fldTransactionPieces"] = ctTransaction.fldTransactionPieces;
                                dr["fldTransactionExport"] = ctTransaction.fldTransactionExport;
                                dr["fldTransactionCarton"] = ctTransaction.fldTransactionCarton;
                                dr["fldProductEAN"] = ctTransaction.fldProductEAN;
                                dr["fldOperatorCode"] = ctTransaction.fldOperatorCode;
                                dr["fldTransactionNetWeight"] = ctTransaction.fldTransactionNetWeight;
                                dr["fldTransactionPC"] = ctTransaction.fldTransactionPC;
                                dr["fldBatchID"] = ctTransaction.fldBatchID;
                                dr["fldTransactionSold"] = ctTransaction.fldTransactionSold;
                                dr["fldExternalSerial"] = ctTransaction.fldExternalSerial;
                                dr["fldTransactionCustomer"] = ctTransaction.fldTransactionCustomer;
                                dr["fldTransactionTareWeight"] = ctTransaction.fldTransactionTareWeight;
                                dr["fldTrasnactionNote"] = ctTransaction.fldTrasnactionNote;
                                dr["fldTransactionStateID"] = ctTransaction.fldTransactionStateID;
                                dr["fldTransactionPrice"] = ctTransaction.fldTransactionPrice;
                                dr["fldTransactionSupplier"] = ctTransaction.fldTransactionSupplier;

                                m_dtTransactions.Rows.Add(dr);


                                #endregion
                            }

                            // The returned table is read below for the new fldTransactionID along
                            // with the net weight, expiry date, grade code and note of each
                            // inserted row. Every follow-up row is built from these results, not
                            // from the cache.
                            dtTransactionResults = SqlBulkOperations.BulkInsert(scConnection, "TRANSACTION",
                               new string[] { "fldTransactionID" },
                               new string[] { "fldTransactionID", "fldTransactionNetWeight", "fldTransactionExpiryDate", "fldGradeCode", "fldTrasnactionNote" },
                               m_dtTransactions, false);


                            foreach (DataRow drResult in dtTransactionResults.Rows)
                            {// ADD XSTOCK INFO.

                                // One pass per inserted transaction. Each one produces an xStock
                                // row, a ReceiveOrder row and a kill row, plus optional
                                // TransactionAdditional, pallet detail and print job rows, all
                                // keyed by the new transaction ID.
                                long lngTransactionID = Converters.ConvertToLong(drResult["fldTransactionID"].ToString());
                                decimal decNetWeight = Converters.ConvertToDecimal(drResult["fldTransactionNetWeight"].ToString());
                                DateTime usedBy = Convert.ToDateTime(drResult["fldTransactionExpiryDate"].ToString());
                                string strGradeCode = drResult["fldGradeCode"].ToString();
                                // The transaction note column carries the pallet ID on upload. It
                                // is cleared on the server further down once the pallet detail row
                                // has been built.
                                long lngPalletID = Converters.ConvertToLong(drResult["fldTrasnactionNote"].ToString());

                                #region INSERT Transaction Additonal

                                // When enabled, each transaction gets a location record whose
                                // current and previous location are both this line's LocationID,
                                // stamped with the signed-in operator.
                                if (IsTransactionAdditional)
                                {
                                    DataRow drTransactionAdditional = m_dtTransactionAdditional.NewRow();

                                    drTransactionAdditional["fldTransactionID"] = lngTransactionID;
                                    drTransactionAdditional["fldPalletLocationID"] = codOrderDetail.LocationID;
                                    drTransactionAdditional["CreatedDateTime"] = DateTime.Now;
                                    drTransactionAdditional["ModifiedDateTime"] = DateTime.Now;
                                    drTransactionAdditional["fldPreviousLocationID"] = codOrderDetail.LocationID;
                                    drTransactionAdditional["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                                    drTransactionAdditional["TransactionAdditionalStatus"] = "Created";

                                    m_dtTransactionAdditional.Rows.Add(drTransactionAdditional);

                                }
                                #endregion
                                #region INSERT XSTOCK
                                // One stock row per transaction, with quantity 1 and the
                                // transaction's net weight. The transaction ID is stored as the
                                // scanned code, which links stock back to the carton.
                                DataRow drXStock = m_dtXStock.NewRow();

                                drXStock["StockID"] = Guid.NewGuid();
                                drXStock["StockDate"] = DateTime.Now;
                                drXStock["StockReceivedDate"] = SelectedPurchaseOrder.OrderReceivedDate;
                                drXStock["StockPurchaseOrderNumber"] = SelectedPurchaseOrder.OrderNumber;
                                drXStock["StockBatch"] = BatchNo;
                                drXStock["ProductCode"] = codOrderDetail.ProductCode;
                                drXStock["StockQty"] = 1;
                                drXStock["StockWeight"] = decNetWeight;
                                drXStock["StockQtyUsed"] = 0.0d;
                                drXStock["StockWeightUsed"] = 0.0d;
                                drXStock["StockScannedCode"] = lngTransactionID.ToString();

                                m_dtXStock.Rows.Add(drXStock);
                                #endregion
                                #region INSERT ReceiveOrder
                                // Mirrors the stock row as a receipt against the selected order:
                                // quantity 1, the carton weight, and the expiry date as the
                                // used-by date. The transaction ID goes in as the serial and is
                                // also the prefix of the ":Saved" note.
                                DataRow drReceiveOrder = m_dtReceiveOrder.NewRow();

                                drReceiveOrder["ReceiveOrderID"] = Guid.NewGuid();

                                drReceiveOrder["OrderID"] = SelectedPurchaseOrder.OrderID;
                                drReceiveOrder["ReceiveOrderDate"] = SelectedPurchaseOrder.OrderReceivedDate;
                                drReceiveOrder["ProductCode"] = codOrderDetail.ProductCode;
                                drReceiveOrder["ReceiveOrderQty"] = 1;
                                drReceiveOrder["ReceiveOrderWeight"] = decNetWeight;
                                drReceiveOrder["ReceiveOrderBatchNumber"] = lngBatchInID.ToString();

                                drReceiveOrder["ReceiveOrderUsedBy"] = usedBy;
                                drReceiveOrder["ReceiveOrderType"] = codOrderDetail.OrderDetailItemType;

                                drReceiveOrder["ReceiveOrderNote"] = lngTransactionID.ToString() + ":Saved";
                                drReceiveOrder["ReceiveOrderSerial"] = lngTransactionID.ToString();

                                m_dtReceiveOrder.Rows.Add(drReceiveOrder);

                                #endregion
                                #region INSERT kill
                                // Most kill columns are filled with empty or zero values. The
                                // meaningful ones are the weight, grade, operator, and the
                                // transaction ID stored in fldRFID.
                                DataRow drKill = m_dtKills.NewRow();

                                drKill["fldKillNLISNo"] = "";
                                drKill["fldKillDate"] = DateTime.Now;
                                drKill["fldKillWeight"] = decNetWeight;
                                drKill["fldKillFatScore"] = 0;
                                drKill["fldOperatorCode"] = AppSettings.Instance.Operator.OperatorCode;
                                drKill["fldKillNLISExported"] = false;
                                drKill["fldRFID"] = lngTransactionID.ToString();
                                drKill["fldGradeCode"] = strGradeCode;
                                drKill["fldBruiseRight"] = "";
                                drKill["fldBruiseLeft"] = "";
                                drKill["fldBodyNo"] = 0;
                                drKill["fldMSAOSS"] = 0;
                                drKill["fldMSAFatDist"] = false;
                                drKill["fldMSAHumpHeight"] = 0;
                                drKill["fldMSADNABarcode"] = "";
                                drKill["fldMSAMeatColour"] = "";
                                drKill["fldMSAPHU"] = 0;
                                drKill["fldMSAAUSMB"] = 0;
                                drKill["fldMSAMB"] = 0;
                                drKill["fldKillTrim"] = 0;
                                drKill["fldKillDentition"] = 0;
                                drKill["fldKillNote"] = "Transaction";
                                drKill["fldPriceAdjust"] = 0;
                                drKill["fldMuscleScore"] = "";
                                drKill["fldLotID"] = 0;
                                drKill["fldKillRightSideWeight"] = 0;
                                drKill["fldKillLeftSideWeight"] = 0;
                                drKill["fldMSABoningGroup"] = "";
                                drKill["fldEarTag"] = "";
                                drKill["fldKillNLISUploadNo"] = "";
                                drKill["fldKillLeftCondemedReason"] = "";
                                drKill["fldKillLeftCondemed"] = "";
                                drKill["fldKillRightCondemedReason"] = "";
                                drKill["fldKillRightCondemed"] = "";
                                drKill["fldKillTailtag"] = "";
                                drKill["fldKillTareWeight"] = 0;
                                drKill["fldKillDataModified"] = false;
                                drKill["fldMSAGradeCode"] = 0;
                                drKill["fldMSARib"] = 0;
                                drKill["fldMSARibFat"] = 0;
                                drKill["fldMSAEMA"] = 0;
                                drKill["fldMSAFatColour"] = 0;
                                drKill["fldMSALoinTemp"] = 0;
                                drKill["fldMSAGrader"] = "";
                                drKill["fldKillSex"] = "";
                                drKill["fldMSAChainNo"] = 0;
                                drKill["fldMSAHidePullerDamage"] = 0;
                                drKill["fldMSAFailMisc"] = 0;
                                drKill["fldMSAButtShape"] = "";
                                drKill["fldMSAWeightClass"] = 0;
                                drKill["fldMSAIndex"] = 0;
                                drKill["fldMSAFatClass"] = "";
                                drKill["fldKillDamageNote"] = "";
                                drKill["fldKillDestinationID"] = 0;
                                drKill["fldKillLiveWgt"] = 0;
                                drKill["KillRFIDRight"] = "";
                                drKill["KillRFIDLeft"] = "";

                                // Example: if the fetched starting number is 500, the first three
                                // kill rows get 500, 501 and 502, and the counter carries on into
                                // the next order line.
                                if (m_lngKillStartvalue > -1)
                                {
                                    drKill["fldKillNumber"] = lngIncrementKillNo;
                                    lngIncrementKillNo++;
                                }


                                m_dtKills.Rows.Add(drKill);

                                #endregion

                                #region INSERT Pallet Details
                                // Only transactions whose note converts to a pallet ID greater
                                // than -1 get a pallet detail row, and their pallet joins the list
                                // to be completed.
                                if (lngPalletID > -1)
                                {
                                    DataRow drPalletDetails = m_dtPalletDetails.NewRow();

                                    drPalletDetails["fldPalletID"] = lngPalletID;
                                    drPalletDetails["fldTransactionID"] = lngTransactionID;
                                    drPalletDetails["fldPalletCartonSold"] = false;
                                    drPalletDetails["PalletDetailDatetime"] = DateTime.Now;
                                    drPalletDetails["PalletDetailNote"] = lngPalletID;

                                    m_dtPalletDetails.Rows.Add(drPalletDetails);

                                    // The pallet is added only once, even when many cartons share
                                    // it.
                                    if (!lstPallets.Contains(lngPalletID))
                                    {
                                        lstPallets.Add(lngPalletID);
                                    }

                                    // Runs once per palletised transaction, straight after its
                                    // pallet detail row is built, and blanks the note on the
                                    // server copy of the transaction.
                                    DBSQLTransaction.Update(scConnection, lngTransactionID,
                                        new SqlParameter("@fldTrasnactionNote", ""));

                                }
                                #endregion
                                #region INSERT MOBILE LABEL PRINTING
                                // A print job row is queued only when manual printing is on and
                                // mobile printing and a printer are both available. The job asks
                                // for PrintQty copies of label type m_lngMobileLabelID for this
                                // transaction.
                                if (PrintOnManual && AppSettings.Instance.MobilePrintingAvailable
                                    && AppSettings.Instance.MobilePrinterAvailable)
                                {
                                    DataRow drMobilePrinting = m_dtMobilePrinting.NewRow();

                                    drMobilePrinting["MobileLabelPrinterID"] = AppSettings.Instance.MobileLabelPrinterID;
                                    drMobilePrinting["MobileLabelTypeID"] = m_lngMobileLabelID;
                                    //Id of the printer label to print
                                    drMobilePrinting["PrimaryKey"] = lngTransactionID;
                                    drMobilePrinting["CreatedDate"] = DateTime.Now;

                                    drMobilePrinting["PrintedDate"] = DBNull.Value;
                                    drMobilePrinting["PrintError"] = DBNull.Value;
                                    drMobilePrinting["Copies"] = PrintQty;

                                    m_dtMobilePrinting.Rows.Add(drMobilePrinting);

                                }
                                #endregion
                            }

                            // The final flag follows whether kill numbers were assigned above.
                            dtKillResults = SqlBulkOperations.BulkInsert(scConnection, "KILL",
                                new string[] { "fldKillNumber" },
                                new string[] { "fldKillNumber", "fldKillWeight" },
                                m_dtKills, (m_lngKillStartvalue > -1));

                            // Dependent tables are inserted only after the transaction results
                            // exist, since every one of their rows carries a server-generated
                            // transaction ID.
                            if (IsTransactionAdditional)
                            {
                                SqlBulkOperations.BulkInsert(scConnection, "TransactionAdditional",
                                new string[] { "TransactionAdditionalID" },
                                new string[] { "TransactionAdditionalID" },
                                m_dtTransactionAdditional, false);
                            }
                            // Insert Stock, Receive Order and Pallet Details
                            SqlBulkOperations.BulkInsert(scConnection, "xStock",
                                new string[] { "StockID" },
                                new string[] { "StockID" },
                                m_dtXStock, false);

                            SqlBulkOperations.BulkInsert(scConnection, "ReceiveOrder",
                                new string[] { "ReceiveOrderID" },
                                new string[] { "ReceiveOrderID" },
                                m_dtReceiveOrder, false);

                            // This insert depends only on PrintOnManual, so it can run with an
                            // empty table when printing is unavailable.
                            if (PrintOnManual)
                            {
                                SqlBulkOperations.BulkInsert(scConnection, "MobileLabelPrintJobs",
                                    new string[] { "MobileLabelPrintJobID" },
                                    new string[] { "MobileLabelPrintJobID" },
                                    m_dtMobilePrinting, false);
                            }


                            SqlBulkOperations.BulkInsert(scConnection, "PalletDetails",
                                new string[] { "fldPalletID" },
                                new string[] { "fldPalletID" },
                                m_dtPalletDetails, true);


                            // After this line's inserts, its displayed OrderDetail is written to
                            // the server in full. Lines with no matching displayed entry are
                            // skipped.
                            OrderDetail odOrderDetail = OrderDetailList
                                .FirstOrDefault(od => od.OrderDetailID == codOrderDetail.OrderDetailID);

                            if (odOrderDetail != null)
                            {
                                DBSQLOrderDetail.UpdateOrderDetailAll(scConnection, odOrderDetail);
                            }

                        }
                        #endregion

                        #region SQL SERVER: Update Transaction Note and Clear Cache once finished
                        // Pallet must be completed after inserts above
                        foreach (long lngPallet in lstPallets)
                        {
                            #region Complete pallet and mark as completed
                            // The pallet is read, updated by ID, and then read again so that the
                            // description and completion steps work from the server's updated
                            // state.
                            Pallet tempPallet = await DBSQLPallet.GetPalletAsync(scConnection, lngPallet);
                            DBSQLPallet.UpdatePallet(scConnection, tempPallet.PalletID);

                            tempPallet = await DBSQLPallet.GetPalletAsync(scConnection, tempPallet.PalletID);
                            // Called with the pallet object and DefaultPalletMix; its result is
                            // not assigned here, and the pallet is written back on the next line.
                            DBSQLPallet.GetPalletDescription(scConnection, tempPallet, DefaultPalletMix);

                            await DBSQLPallet.UpdatePalletAsync(scConnection, tempPallet);
                            // Completion uses the PalletUseByCartonExp setting.
                            await DBSQLPallet.MarkPalletAsCompleteAsync(scConnection, tempPallet, PalletUseByCartonExp);

                            // The pallet label print opens its own connection from the connection
                            // string instead of using the open scConnection.
                            if (GoodsReceivedPrintPalletOnComplete && AppSettings.Instance.MobilePrintingAvailable
                                    && AppSettings.Instance.MobilePrinterAvailable)
                            {
                                DBSQLMobileLabelPrinter.PrintPallet(MyDeclaration.SQLConnectionString, tempPallet,
                                    "PalletLabel");
                            }
                            #endregion
                        }
                        #endregion
                    }
                    finally
                    {
                        // Also runs when Abort returns early from inside this block.
                        scConnection.Close();
                    }
                }


            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
                return false;
            }
            finally
            {
                ScreenFinished();
            }

            return true;
        }

        /// <summary>
        /// Lets the user link a scanned barcode that matched no product. Every order line is listed
        /// as "code | description", with a search option placed first.
        /// </summary>
        public async Task PromptAssociate(string strFullBarcode, string strSymbolName, string strSupplierCode)
        {
            try
            {
                // The value derived here is the one both associated and re-processed. Only the
                // supplier code and symbology travel with it to the search page.
                string strBarcode = ReturnBarcode(strFullBarcode, strSymbolName);
                List<string> lst = OrderDetailList
                                .Select(o => o.ProductCode + " | " + o.ProductDescription).ToList();
                lst.Insert(0, "Search for Product...");

                string strAction = await base.CoreMethods.DisplayActionSheet("Barcode Association: Search or Select Product", "Cancel", null, lst.ToArray());

                if (strAction == "Cancel")
                {
                    return;
                }

                // Search hands the barcode details to the association page and ends here without
                // associating anything.
                if (strAction == "Search for Product...")
                {
                    FullBarcode barcodeInfo = new FullBarcode
                    {
                        Barcode = strBarcode,
                        SymbolName = strSymbolName,
                        SupplierCode = strSupplierCode
                    };

                    await base.CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(barcodeInfo);
                    return;
                }

                // Takes the product code from the chosen entry. For example, "ABC123 | Beef Rump"
                // gives "ABC123".
                string strCode = strAction.Split('|')[0].Trim();

                // On success the barcode is processed again so the scan that triggered the prompt
                // is handled against the new association.
                if (await AssociateBarcode(strBarcode, strCode, SelectedPurchaseOrder.SupplierName, SelectedPurchaseOrder.SupplierCode, ""))
                {
                    await Alert("Barcode Associated", "Barcode (" + strBarcode + ") is associated to " + strCode + ".", "Ok");
                    await ProcessBarcode(strBarcode, strSymbolName);
                }
                else
                {
                    await Error("Alert", "Barcode not associated!", "Ok");
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
                return;
            }
        }

        /// <summary>
        /// Stores a barcode-to-product link on the server, replacing an existing link for that
        /// barcode only if the user agrees. Returns true only when the new barcode row is inserted
        /// and the supplier link has been added.
        /// </summary>
        public async Task<bool> AssociateAsync(string strProductCode, string strBarcode, string strSupplier)
        {
            try
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        ProductBarcode pbBarcode = await DBSQLProductBarcode.GetProductBarcodeAsync(scConnection, strBarcode);


                        // An existing link is deleted only after the user confirms. Answering No
                        // returns false, and the finally block still closes the connection.
                        if (pbBarcode != null)
                        {
                            if (!await YesNoError("Alert", "The Barcode (" + pbBarcode.ProductAltEANBarcode + ") is already associated with Product: "
                            + pbBarcode.ProductCode + ", Do you wish to replace?", "Yes", "No"))
                            {
                                return false;
                            }

                            await DBSQLProductBarcode.DeleteProductBarcode(scConnection, pbBarcode);
                        }

                        ProductBarcode objProductBarcode = new ProductBarcode()
                        {
                            ProductCode = strProductCode,
                            ProductAltEANBarcode = strBarcode,
                            ProductAltSupplier = strSupplier,
                            ProductAltSupplierCode = ""
                        };

                        // A returned ID of 0 or less counts as a failed insert.
                        int intProductBarcodeID = await DBSQLProductBarcode.InsertProductBarcode(scConnection, objProductBarcode);
                        if (intProductBarcodeID > 0)
                        {
                            // Records the product against the supplier once the barcode row
                            // exists.
                            await DBSQLProductSuppliers.InsertProductSuppliers(scConnection, objProductBarcode.ProductCode,
                                strSupplier, 1, "", true);
                            return true;
                        }
                        else
                        {
                            // This exception is caught by the outer catch, reported through
                            // ManageExceptions, and the method then returns false.
                            throw new AlertException("Product Barcode was not inserted into the database!");
                        }
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }


            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", true);
            }

            // Reached after an exception has been handled.
            return false;
        }
        #endregion

        #endregion Methods 
    }
}
