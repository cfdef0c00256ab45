/*
 * Runs a stock level check for one product at a time. A scanned or typed code is resolved to a
 * product, and its details and current level are loaded from SQL Server. Each scan adds to local
 * ProductLevelCheck records in App.Database, and the counted "new" quantity and weight on screen
 * are re-read from those records after every scan. UpdateLevel writes the counted level back to
 * SQL Server inside one named transaction and logs the change. It commits, deletes that product's
 * local checks and resets the screen. m_blnScannerBusy is shared by both scan paths, and
 * ResetValues runs after a clear or a successful update.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using FreshMvvm;
using Xamarin.Forms;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Implements IBarcodeListener so hardware scans arrive through BarcodeScanned. The four
    /// commands are created in the constructor, and their handlers are async void methods that
    /// catch their own exceptions.
    /// </summary>
    public class ProductLevelPageModel : BasePageModel, IBarcodeListener
    {
        //------------------------------------------------
        //* Current Members
        //------------------------------------------------
        private bool m_blnScannerBusy;

        //Levels will be stored in these variables
        private decimal m_decProductLevel = (decimal)0.00;
        /// <summary>
        /// Together with the level field above, holds the product-wide level and weight read from
        /// fldProductLevel and fldProductLevelWeight in GetProductSQL. They are shown when
        /// IsByLocation is false, listed as the "ALL" from-values in the confirmation text, and
        /// captured as the old values in UpdateLevel's log line.
        /// </summary>
        private decimal m_decProductLevelWeight = (decimal)0.00;

        #region Scan by Serial No (Singapore)
        /// <summary>
        /// Hardware scan entry point. EnteredProductCode is cleared before processing so a
        /// half-typed code does not stay on screen. The busy flag is released in finally even if
        /// ProcessBarcode throws.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // A scan that arrives while another scan or typed entry is being processed is dropped,
            // not queued.
            if ((m_blnScannerBusy == false))
            {
                m_blnScannerBusy = true;
                try
                {
                    EnteredProductCode = "";
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// Bound by the view to the typed-code input; the constructor wires it to BarcodeEntered.
        /// </summary>
        public Command<string> BarcodeEnteredCommand { get; }

        /// <summary>
        /// Typed-code path. It sets the same busy flag, so hardware scans are ignored while a typed
        /// code is processed, and passes an empty symbology name to ProcessBarcode.
        /// </summary>
        private async void BarcodeEntered(string strBarcode)
        {
            try
            {
                m_blnScannerBusy = true;

                // Whitespace-only input gets the error dialog. A null argument makes Trim throw,
                // and the catch below reports it instead.
                if (strBarcode.Trim() == "")
                {
                    await this.Error("Error", "Please enter Barcode or Product Code!", "OK");
                    return;
                }

                await ProcessBarcode(strBarcode, "");
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "Unable to process entered barcode!", true);
            }
            finally
            {
                // The finally also runs on the early return above, so an empty entry never leaves
                // the scanner blocked.
                m_blnScannerBusy = false;
            }
        }
        #endregion

        #region Clear Button
        /// <summary>
        /// Bound to the Clear button; wired to Clear in the constructor.
        /// </summary>
        public Command ClearCommand { get; }

        /// <summary>
        /// Clear/Reset Values
        /// </summary>
        private async void Clear()
        {
            // The loading screen goes up before the YES/NO dialog. The finally closes it whether
            // the operator confirms, declines or the delete fails.
            await this.ScreenLoading("Please wait...");
            try
            {
                if (await this.Alert("CLEAR NEW LEVEL", "Are you sure you want to continue?", "YES", "NO") == true)
                {
                    // DeleteAllProductLevelChecks takes no product code, unlike the per-product
                    // delete used after an update, so every locally stored check goes, not just
                    // this product's.
                    await App.Database.DeleteAllProductLevelChecks();
                    ShowProductLayout = false;
                    ResetValues();
                }
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "Clearing level failed!", true);
            }
            finally
            {
                this.ScreenFinished();
            }
        }
        #endregion

        #region ItemLookup Button
        /// <summary>
        /// Bound to the item lookup button; wired to ItemLookUp in the constructor.
        /// </summary>
        public Command ItemLookupCommand { get; }

        /// <summary>
        /// Product Lookup
        /// </summary>
        private async void ItemLookUp()
        {
            // Opens the product picker. A product chosen there comes back through ReverseInit,
            // which feeds its EAN barcode into ProcessBarcode.
            await base.CoreMethods.PushPageModel<ProductPageModel>(true);
        }
        #endregion

        #region Update Level
        /// <summary>
        /// Bound to the update button; wired to UpdateLevel in the constructor.
        /// </summary>
        public Command UpdateLevelCommand { get; }

        /// <summary>
        /// Checks the entered values and builds a FROM/TO confirmation message, then writes the
        /// level in one SQL transaction. Homestyle writes the entered figures directly. Otherwise
        /// transaction rows are adjusted and the level is recomputed. Errors inside the connection
        /// block roll back and are shown with their raw message. Errors before it, such as
        /// GetLevels' alerts, go to the outer catch. ScreenFinished in the outer finally runs on
        /// every path, including early returns and a NO answer.
        /// </summary>
        private async void UpdateLevel()
        {
            // Declared outside both branches so each inner catch can roll back. If Open throws
            // before BeginTransaction, this is still null; the Rollback attempt then throws, and
            // the nested catch reports that before the original error.
            SqlTransaction stTransaction = null;
            try
            {
                // Captured before any database work, so the Standard branch logs the product-wide
                // level loaded by GetProductSQL as its FROM value.
                decimal decOldQty = m_decProductLevel;
                decimal decOldWgt = m_decProductLevelWeight;
                // Filled only in the Standard branch, from the level the database reports after
                // the adjustments.
                decimal decNewOldQty = 0;
                decimal decNewOldWgt = 0;

                // ProductQtyNew and ProductWeightNew are already decimals, so the checks below run
                // on their string form. The length test only catches an empty string.
                string strNewQty = ProductQtyNew.ToString();
                string strNewWgt = ProductWeightNew.ToString();
                
                // Check if variable can be converted to decimal
                if (strNewQty.Length == 0 || GeneralMethods.IsDecimal(strNewQty) == false)
                {
                    await this.Error("Error", "Invalid New Level! Please correct it.", "OK");
                    return;
                }
                if (strNewWgt.Length == 0 || GeneralMethods.IsDecimal(strNewWgt) == false)
                {
                    await this.Error("Error", "Invalid New Weight! Please correct it.", "OK");
                    return;
                }

                // Every confirmation message starts with the "code - description" text built in
                // GetProductSQL.
                string strMsg = ProductDesc + "\r\n";

                #region Homestyle
                // Homestyle path: the entered ProductQtyNew and ProductWeightNew become the
                // product level as they are. No local checks are read and no transaction rows are
                // adjusted.
                if (IsHomestyle)
                {
                    strMsg = strMsg + "FROM: \r\n";
                    strMsg = strMsg + "   Level: " + ProductQty.ToString("F0") + "\r\n";
                    strMsg = strMsg + "   Weight: " + ProductWeight.ToString("F3") + "\r\n";
                    strMsg = strMsg + "TO\r\n";
                    strMsg = strMsg + "   Level: " + ProductQtyNew.ToString("F0") + "\r\n";
                    strMsg = strMsg + "   Weight: " + ProductWeightNew.ToString("F3") + "\r\n";
                    strMsg += "\r\nAre you sure you want to continue?";

                    if (await this.Alert("UPDATE PRODUCT LEVEL!!!", strMsg, "YES", "NO") == true)
                    {
                        await this.ScreenLoading("Please wait...");
                        // The short delay yields to the UI so the loading indicator can appear
                        // before the synchronous SQL calls below block it.
                        await Task.Delay(50);

                        using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                        {
                            try
                            {
                                scConnection.Open();

                                // Both branches begin a transaction under the same name.
                                stTransaction = scConnection.BeginTransaction("UploadStocktakeTransaction");

                                string strLog = "Update Product " + ProductDesc;

                                DBSQLProduct.UpdateProductLevel(scConnection, stTransaction, ProductCode, ProductQtyNew, ProductWeightNew);

                                #region Insert SQL Log
                                // Example log text: "Update Product P1 - Bolt FROM 10 LVL (5.000
                                // KG) TO 12 LVL (6.000 KG)". FROM uses ProductQty, which is
                                // per-location when IsByLocation is on.
                                strLog = strLog + " FROM " + ProductQty.ToString("F0") + " LVL (" + ProductWeight.ToString("F3") + " KG)";
                                strLog = strLog + " TO " + ProductQtyNew.ToString("F0") + " LVL (" + ProductWeightNew.ToString("F3") + " KG)";
                                // The log insert runs on the same transaction, so if it throws,
                                // the level change is rolled back with it.
                                DBSQLLog.InsertPCSLog(scConnection, stTransaction, AppSettings.Instance.Operator.OperatorCode, 202, strLog);
                                #endregion

                                // Local checks are deleted only after the commit, so a failed
                                // server update leaves the counted scans in place for another
                                // attempt.
                                stTransaction.Commit();

                                await App.Database.DeleteProductLevelChecks(ProductCode);

                                await this.Alert("Information", "Updated Successfully!", "OK");

                                ResetValues();
                            }
                            catch (Exception exc)
                            {
                                // The rollback has its own try, so a rollback failure is reported
                                // and the original exception is still reported and shown
                                // afterwards.
                                try
                                {
                                    stTransaction.Rollback();
                                }
                                catch (Exception excR)
                                {
                                    await this.ManageExceptions(excR, "Update Level failed!", true);
                                }

                                await this.ManageExceptions(exc, "Update Level failed!", true);
                                await this.Error("Error", exc.Message, "OK");
                            }
                            finally
                            {
                                scConnection.Close();
                            }
                        }
                    }
                }
                #endregion
                #region Standard
                else
                {
                    // For non-traceable products, GetLevels first saves the on-screen new values
                    // into the local check. It throws AlertException when there is nothing to
                    // update or no location is chosen. That happens before any confirmation is
                    // shown, and the outer catch handles it.
                    List<ProductLevelCheck> lstLevels = await GetLevels();
                    // Per-location old and new figures used here only to build the confirmation
                    // text; the database changes below work from lstLevels.
                    List<ProductLevelCheck.LocationLevel> lstLocs = await ProductLevelCheck.GetLocationLevels(AppSettings.Instance.SQLConnectionString, ProductCode);

                    foreach (ProductLevelCheck.LocationLevel llLevel in lstLocs)
                    {
                        // An entry with LocationID -1 is shown as "ALL" with the product-wide
                        // level as its FROM values.
                        if (llLevel.LocationID > -1)
                        {
                            // A location ID missing from PalletLocations loses its LOCATION
                            // header, but its FROM and TO lines are still listed.
                            PalletLocation plLoc = PalletLocations.FirstOrDefault(i => i.PalletLocationID == llLevel.LocationID);
                            if (plLoc != null)
                            {
                                strMsg = strMsg + "\nLOCATION: " + plLoc.PalletLocationDescription + " \r\n";
                            }
                            
                            strMsg = strMsg + "FROM: \r\n";
                            strMsg = strMsg + "   Level: " + llLevel.Qty.ToString("F0") + "\r\n";
                            strMsg = strMsg + "   Weight: " + llLevel.Weight.ToString("F3") + "\r\n";
                        }
                        else
                        {
                            strMsg = strMsg + "\nLOCATION: ALL \r\n";
                            strMsg = strMsg + "FROM: \r\n";
                            strMsg = strMsg + "   Level: " + m_decProductLevel.ToString("F0") + "\r\n";
                            strMsg = strMsg + "   Weight: " + m_decProductLevelWeight.ToString("F3") + "\r\n";
                        }

                        strMsg = strMsg + "TO\r\n";
                        strMsg = strMsg + "   Level: " + llLevel.NewQty.ToString("F0") + "\r\n";
                        strMsg = strMsg + "   Weight: " + llLevel.NewWeight.ToString("F3") + "\r\n";
                    }

                    strMsg += "\r\nAre you sure you want to continue?";

                    if (await this.Alert("UPDATE PRODUCT LEVEL!!!", strMsg, "YES", "NO") == true)
                    {
                        await this.ScreenLoading("Please wait...");
                        await Task.Delay(50);

                        using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                        {
                            try
                            {
                                scConnection.Open();

                                stTransaction = scConnection.BeginTransaction("UploadStocktakeTransaction");

                                if (lstLevels.Count > 0)
                                {
                                    //> Traceable
                                    if (ProductTraceable == true)
                                    {
                                        // With All selected, SetAllAsSold gets only the product
                                        // code. Otherwise it also gets the location of every local
                                        // check, so only those locations are touched. Either way
                                        // SetAsUnSold then receives every scanned serial. For
                                        // example, with serials 1, 2 and 3 in a location and only
                                        // 1 and 3 scanned, all three are passed as sold and 1 and
                                        // 3 are passed back as unsold.
                                        if (AllLocation == true)
                                        {
                                            DBSQLTransaction.SetAllAsSold(scConnection, stTransaction, ProductCode, 
                                                string.Format("Product Level Check Adjusted - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}", 
                                                    DateTime.Now, 
                                                    AppSettings.Instance.Operator.OperatorCode));
                                        }
                                        else
                                        {
                                            DBSQLTransaction.SetAllAsSold(scConnection, stTransaction, ProductCode, 
                                                lstLevels.Select(i => i.LocationID).ToList(), 
                                                string.Format("Product Level Check Adjusted - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}", 
                                                    DateTime.Now, 
                                                    AppSettings.Instance.Operator.OperatorCode));
                                        }

                                        DBSQLTransaction.SetAsUnSold(scConnection, stTransaction, lstLevels.Select(i => i.SerialNo).ToList());

                                        foreach (ProductLevelCheck plcLevel in lstLevels)
                                        {
                                            // SerialNo holds the TransactionID as text, set in
                                            // ProcessBarcode. A row is linked to a location only
                                            // when both values are non-negative. Checks made while
                                            // All was selected never had a LevelLocation, so they
                                            // keep the LocationID a new ProductLevelCheck starts
                                            // with.
                                            long lngTransactionID = Converters.ConvertToLong(plcLevel.SerialNo);
                                            long lngDefaultLoc = plcLevel.LocationID;

                                            if (lngTransactionID > -1 && lngDefaultLoc > -1)
                                            {
                                                // Records the counted location against each scanned
                                                // transaction, inside the same transaction as the
                                                // sold/unsold changes.
                                                DBSQLTransactionAdditional.InsertOrUpdate(scConnection, stTransaction, lngTransactionID, plcLevel.LocationID);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        //> Non-Traceable
                                        foreach (ProductLevelCheck plcLevel in lstLevels)
                                        {
                                            // For non-traceable products, each local check is one
                                            // location's counted total.
                                            long lngLoc = plcLevel.LocationID;
                                            // The cast drops any fraction: a counted 2.7 becomes
                                            // 2.
                                            int nNewQty = (int)plcLevel.Qty;
                                            decimal dNewWt = plcLevel.Weight;

                                            // Per-transaction mode treats stock as individual
                                            // transaction rows. The other mode goes through
                                            // NonTraceable's aggregate stock calls.
                                            if (AppSettings.Instance.NonTraceablePerTransaction == true)
                                            {
                                                // Weight-based products pass only the counted weight
                                                // to ChangeStockByWeight; the counted quantity is
                                                // not used on this path.
                                                if (ProductWeightBased == true)
                                                {
                                                    NonTraceable.ChangeStockByWeight(scConnection, ProductCode, dNewWt, lngLoc, 
                                                        AppSettings.Instance.Operator.OperatorCode, AppSettings.Instance.DeviceName, 
                                                        stTransaction,
                                                        string.Format("Product Level Check Adjusted - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}",
                                                            DateTime.Now,
                                                            AppSettings.Instance.Operator.OperatorCode));
                                                }
                                                else
                                                {
                                                    List<Transaction> trList = DBSQLTransaction.GetYoungestTransactions(scConnection, stTransaction, ProductCode, lngLoc);

                                                    // The current quantity is the number of rows
                                                    // GetYoungestTransactions returns for this product
                                                    // and location.
                                                    int nCurrentQty = trList.Count;

                                                    if (nCurrentQty < nNewQty)
                                                    {
                                                        // Example: 5 rows and a count of 8 inserts 3.
                                                        int nInsert = nNewQty - nCurrentQty;
                                                        DBSQLTransaction.InsertNonTraceablePerTransaction(scConnection, stTransaction, ProductCode, lngLoc, nInsert, 1);
                                                    }
                                                    else if (nNewQty < nCurrentQty)
                                                    {
                                                        // Example: 5 rows and a count of 2 marks the first 3
                                                        // rows of trList as sold, in the order
                                                        // GetYoungestTransactions returned them.
                                                        int nSold = nCurrentQty - nNewQty;
                                                        List<string> lstSoldTrans = new List<string>();
                                                        for (int i = 0; i < nSold; i++)
                                                        {
                                                            lstSoldTrans.Add(trList[i].TransactionID.ToString());
                                                        }

                                                        if (lstSoldTrans.Count > 0)
                                                        {
                                                            DBSQLTransaction.SetAsSold(scConnection, stTransaction, lstSoldTrans,
                                                                string.Format("Product Level Check Adjusted - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}",
                                                                    DateTime.Now,
                                                                    AppSettings.Instance.Operator.OperatorCode));
                                                        }
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // Aggregate mode compares the count with
                                                // GetCurrentStock for the location and closes the
                                                // gap in either direction; equal values change
                                                // nothing.
                                                int nCurrentQty = NonTraceable.GetCurrentStock(scConnection, stTransaction, ProductCode, lngLoc);

                                                if (nCurrentQty < nNewQty)
                                                {
                                                    int nInsert = nNewQty - nCurrentQty;
                                                    // CheckForDefaultBatch runs inside the same
                                                    // transaction, before the new stock rows are
                                                    // inserted.
                                                    DBSQLBatch.CheckForDefaultBatch(scConnection, stTransaction);
                                                    DBSQLTransaction.InsertNonTraceable(scConnection, stTransaction, ProductCode, lngLoc, nInsert);
                                                }
                                                else if (nNewQty < nCurrentQty)
                                                {
                                                    int nSold = nCurrentQty - nNewQty;
                                                    // Example: stock of 10 and a count of 7 passes 3 to
                                                    // ReduceStock.
                                                    NonTraceable.ReduceStock(scConnection, stTransaction, ProductCode, nSold, lngLoc, AppSettings.Instance.Operator.OperatorCode,
                                                        string.Format("Product Level Check Adjusted - {0: dd/MM/yyyy hh:mm:ss} by Operator ID: {1}",
                                                            DateTime.Now,
                                                            AppSettings.Instance.Operator.OperatorCode));
                                                }
                                            }
                                        }
                                    }
                                }

                                string strLog = "Update Product " + ProductDesc;
                                
                                // Read back inside the uncommitted transaction after all
                                // adjustments, so the Standard branch never stores ProductQtyNew
                                // directly. The saved level is whatever GetNewLevel and
                                // GetNewWeightLevel report once the rows have changed.
                                decNewOldQty = DBSQLProduct.GetNewLevel(scConnection, stTransaction, ProductCode);
                                decNewOldWgt = DBSQLProduct.GetNewWeightLevel(scConnection, stTransaction, ProductCode);
                                
                                DBSQLProduct.UpdateProductLevel(scConnection, stTransaction, ProductCode, decNewOldQty, decNewOldWgt);

                                #region Insert SQL Log
                                // FROM is the product-wide level captured at the start and TO is
                                // the recomputed level, so the log shows totals even when only one
                                // location was counted.
                                strLog = strLog + " FROM " + decOldQty.ToString("F0") + " LVL (" + decOldWgt.ToString("F3") + " KG)";
                                strLog = strLog + " TO " + decNewOldQty.ToString("F0") + " LVL (" + decNewOldWgt.ToString("F3") + " KG)";
                                DBSQLLog.InsertPCSLog(scConnection, stTransaction, AppSettings.Instance.Operator.OperatorCode, 202, strLog);
                                #endregion
                                
                                stTransaction.Commit();

                                // As in the Homestyle branch, the local checks for this product
                                // are removed only after a successful commit.
                                await App.Database.DeleteProductLevelChecks(ProductCode);

                                await this.Alert("Information", "Updated Successfully!", "OK");
                                
                                ResetValues();
                            }
                            catch (Exception exc)
                            {
                                try
                                {
                                    stTransaction.Rollback();
                                }
                                catch (Exception excR)
                                {
                                    await this.ManageExceptions(excR, "Update Level failed!", true);
                                }

                                await this.ManageExceptions(exc, "Update Level failed!", true);
                                await this.Error("Error", exc.Message, "OK");
                            }
                            finally
                            {
                                scConnection.Close();
                            }
                        }
                    }
                }
                #endregion
            }
            catch (Exception exc)
            {
                // Catches failures outside the connection block, including GetLevels' alerts and
                // errors from GetLocationLevels.
                await this.ManageExceptions(exc, "Update Level failed!", true);
            }
            finally
            {
                // Also runs when no loading screen was shown, as after a validation failure or a
                // NO answer.
                this.ScreenFinished();
            }
        }
        #endregion

        #region Message
        private string m_strMessage = "";
        private bool m_blnShowMessage;

        /// <summary>
        /// In homestyle mode the message area is always hidden, whatever was stored last.
        /// </summary>
        public bool ShowMessage
        {
            get
            {
                if (IsHomestyle)
                {
                    return false;
                }
                return m_blnShowMessage;
            }
            set
            {
                m_blnShowMessage = value;
                RaisePropertyChanged("ShowMessage");
            }
        }

        /// <summary>
        /// Setting Message also sets ShowMessage from whether the text is empty. Assigning an empty
        /// string, as ResetValues and ProcessBarcode do, hides the message area.
        /// </summary>
        public string Message
        {
            get { return m_strMessage; }
            set
            {
                m_strMessage = value;
                ShowMessage = !m_strMessage.IsEmpty();
                RaisePropertyChanged("Message");
            }
        }
        #endregion

        #region All Location
        private bool m_blnAllLocation;

        /// <summary>
        /// Selecting All clears LevelLocation. Traceable scans made afterwards are stored without a
        /// location, and GetNewLevel then sums every check for the product. Turning All off does
        /// not restore the previous location.
        /// </summary>
        public bool AllLocation
        {
            get
            {
                return m_blnAllLocation;
            }
            set
            {
                m_blnAllLocation = value;
                if (m_blnAllLocation == true)
                {
                    LevelLocation = null;
                }

                RaisePropertyChanged("AllLocation");
            }
        }
        #endregion

        #region IsByLocation
        private bool m_blnIsByLocation;

        /// <summary>
        /// Turning by-location off clears SelectedLocation and shows the product-wide level again.
        /// Turning it on changes nothing here; ChangeLevelByLocation loads the per-location
        /// figures.
        /// </summary>
        public bool IsByLocation
        {
            get { return m_blnIsByLocation; }
            set
            {
                m_blnIsByLocation = value;

                if (m_blnIsByLocation == false)
                {
                    SelectedLocation = null;
                    ProductQty = m_decProductLevel;
                    ProductWeight = m_decProductLevelWeight;
                }

                RaisePropertyChanged("IsByLocation");
            }
        }
        #endregion

        #region SelectedLocation
        private PalletLocation m_plSelectedLocation;

        /// <summary>
        /// Chooses which location's current level is shown through ChangeLevelByLocation; counted
        /// scans go to LevelLocation instead.
        /// </summary>
        public PalletLocation SelectedLocation
        {
            get { return m_plSelectedLocation; }
            set
            {
                m_plSelectedLocation = value;
                RaisePropertyChanged("SelectedLocation");
            }
        }
        #endregion

        #region LevelLocation
        private PalletLocation m_plLevelLocation;

        /// <summary>
        /// The location that new counts are recorded against. InsertRecord, GetNewLevel, GetLevels
        /// and ProcessBarcode's checks all read it, and selecting All nulls it.
        /// </summary>
        public PalletLocation LevelLocation
        {
            get { return m_plLevelLocation; }
            set
            {
                m_plLevelLocation = value;
                RaisePropertyChanged("LevelLocation");
            }
        }
        #endregion

        #region PalletLocations
        private ObservableRangeCollection<PalletLocation> m_ocPalletLocations = new ObservableRangeCollection<PalletLocation>();

        /// <summary>
        /// Loaded from the local database in Init. UpdateLevel also uses it to turn location IDs
        /// into descriptions for the confirmation text.
        /// </summary>
        public ObservableRangeCollection<PalletLocation> PalletLocations
        {
            get { return m_ocPalletLocations; }
            set
            {
                m_ocPalletLocations = value;
                RaisePropertyChanged("PalletLocations");
            }
        }
        #endregion

        #region Product Level
        /// <summary>
        /// Read from settings on each access. When true, ProcessBarcode moves focus to the
        /// new-quantity entry after every scan.
        /// </summary>
        public bool ChangeProductLevel
        {
            get
            {
                return AppSettings.Instance.ChangeProductLevel;
            }
        }

        private decimal m_decProductQtyOld;
        /// <summary>
        /// Quantity last seen by ReCalculateWeight. ProcessBarcode sets it after each scan so that
        /// only later manual edits trigger a weight recalculation.
        /// </summary>
        public decimal ProductQtyOld
        {
            get { return m_decProductQtyOld; }
            set
            {
                m_decProductQtyOld = value;
                RaisePropertyChanged("ProductQtyOld");
            }
        }

        #region NewQty
        private Custom_Classes.CustomSelectAllEntry m_objNewQtyEntry;
        /// <summary>
        /// A view control reference that the code-behind assigns. It may be null, so ProcessBarcode
        /// checks before calling Focus.
        /// </summary>
        public Custom_Classes.CustomSelectAllEntry NewQtyEntry
        {
            get { return m_objNewQtyEntry; }
            set
            {
                m_objNewQtyEntry = value;
                RaisePropertyChanged("NewQtyEntry");
            }
        }
        #endregion

        #region NewWgt
        private Custom_Classes.CustomSelectAllEntry m_objNewWgtEntry;
        public Custom_Classes.CustomSelectAllEntry NewWgtEntry
        {
            get { return m_objNewWgtEntry; }
            set
            {
                m_objNewWgtEntry = value;
                RaisePropertyChanged("NewWgtEntry");
            }
        }
        #endregion

        #region ProductFixWeight
        private decimal m_decProductFixWeight;
        /// <summary>
        /// Per-unit weight, rounded to three decimals in GetProductSQL. Used when a scan carries no
        /// weight and by ReCalculateWeight.
        /// </summary>
        public decimal ProductFixWeight
        {
            get { return m_decProductFixWeight; }
            set
            {
                m_decProductFixWeight = value;
                RaisePropertyChanged("ProductFixWeight");
            }
        }
        #endregion

        #region ProductPiecesDependant
        private bool m_blnProductPiecesDependant;
        /// <summary>
        /// When true and ProductPieces is positive, ProcessBarcode multiplies scanned quantities by
        /// ProductPieces, and traceable checks count a transaction's pieces instead of 1.
        /// </summary>
        public bool ProductPiecesDependant
        {
            get { return m_blnProductPiecesDependant; }
            set
            {
                m_blnProductPiecesDependant = value;
                RaisePropertyChanged("ProductPiecesDependant");
            }
        }
        #endregion

        #region ProductPieces
        private int m_intProductPieces;
        public int ProductPieces
        {
            get { return m_intProductPieces; }
            set
            {
                m_intProductPieces = value;
                RaisePropertyChanged("ProductPieces");
            }
        }
        #endregion

        #region SupplierName
        private string m_strSupplierName = "";
        public string SupplierName
        {
            get { return m_strSupplierName; }
            set
            {
                m_strSupplierName = value;
                RaisePropertyChanged("SupplierName");
            }
        }
        #endregion

        #region ProductSize
        private int m_intProductSize;
        public int ProductSize
        {
            get { return m_intProductSize; }
            set
            {
                m_intProductSize = value;
                RaisePropertyChanged("ProductSize");
            }
        }
        #endregion

        #region UnitOfMeasure
        private string m_strUnitOfMeasure = "";
        public string UnitOfMeasure
        {
            get { return m_strUnitOfMeasure; }
            set
            {
                m_strUnitOfMeasure = value;
                RaisePropertyChanged("UnitOfMeasure");
            }
        }
        #endregion

        #region ProductCost
        private decimal m_decProductCost = 0.00M;
        public decimal ProductCost
        {
            get { return m_decProductCost; }
            set
            {
                m_decProductCost = value;

                RaisePropertyChanged("ProductCost");
            }
        }
        #endregion

        #region ProductPrice
        private decimal m_decProductPrice = 0.00M;
        public decimal ProductPrice
        {
            get
            {
                return m_decProductPrice;
            }
            set
            {
                m_decProductPrice = value;
                RaisePropertyChanged("ProductPrice");
            }
        }
        #endregion

        #region IsPopup
        private bool m_blnIsPopup;
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }
        #endregion

        #region ShowProductLayout
        private bool m_blnShowProductLayout;
        /// <summary>
        /// Set true once GetProductSQL loads a product. It is hidden at the start of every scan and
        /// by Clear and ResetValues, so a failed lookup does not leave the previous product on
        /// screen.
        /// </summary>
        public bool ShowProductLayout
        {
            get { return m_blnShowProductLayout; }
            set
            {
                m_blnShowProductLayout = value;
                RaisePropertyChanged("ShowProductLayout");
            }
        }
        #endregion

        #region EnteredProductCode
        private string m_strEnteredProductCode = "";
        /// <summary>
        /// Cleared at the start of a hardware scan and again after a product loads.
        /// </summary>
        public string EnteredProductCode
        {
            get { return m_strEnteredProductCode; }
            set
            {
                m_strEnteredProductCode = value;
                RaisePropertyChanged("EnteredProductCode");
            }
        }
        #endregion

        #region ProductCode
        private string m_strProductCode = "";
        public string ProductCode
        {
            get { return m_strProductCode; }
            set
            {
                m_strProductCode = value;
                RaisePropertyChanged("ProductCode");
            }
        }
        #endregion

        #region ProductBarcode
        private string m_strProductBarcode = "";
        public string ProductBarcode
        {
            get { return m_strProductBarcode; }
            set
            {
                m_strProductBarcode = value;
                RaisePropertyChanged("ProductBarcode");
            }
        }
        #endregion

        #region ProductDesc
        private string m_strProductDesc = "";
        /// <summary>
        /// Holds "code - description" as built in GetProductSQL. It is used in confirmation text,
        /// log lines and new local checks; ProductDescription below holds the description alone.
        /// </summary>
        public string ProductDesc
        {
            get { return m_strProductDesc; }
            set
            {
                m_strProductDesc = value;
                RaisePropertyChanged("ProductDesc");
            }
        }
        #endregion

        #region ProductDescription
        private string m_strProductDescription = "";
        public string ProductDescription
        {
            get { return m_strProductDescription; }
            set
            {
                m_strProductDescription = value;
                RaisePropertyChanged("ProductDescription");
            }
        }
        #endregion

        #region ProductQty
        private decimal m_decProductQty;
        /// <summary>
        /// Current level on screen: product-wide, or for SelectedLocation when IsByLocation is on.
        /// </summary>
        public decimal ProductQty
        {
            get { return m_decProductQty; }
            set
            {
                m_decProductQty = value;
                RaisePropertyChanged("ProductQty");
            }
        }
        #endregion

        #region ProductWeight
        private decimal m_decProductWeight;
        public decimal ProductWeight
        {
            get { return m_decProductWeight; }
            set
            {
                m_decProductWeight = value;
                RaisePropertyChanged("ProductWeight");
            }
        }
        #endregion

        #region ProductQtyNew
        private decimal m_decProductQtyNew;
        /// <summary>
        /// Counted level that GetNewLevel rebuilds from local checks. It can be edited by hand when
        /// UpdateManualEntry allows. Homestyle writes it straight to the server; the non-traceable
        /// Standard path copies it into the local check through UpdateRecord.
        /// </summary>
        public decimal ProductQtyNew
        {
            get { return m_decProductQtyNew; }
            set
            {
                m_decProductQtyNew = value;
                RaisePropertyChanged("ProductQtyNew");
            }
        }
        #endregion

        #region ProductWeightNew
        private decimal m_decProductWeightNew;
        public decimal ProductWeightNew
        {
            get { return m_decProductWeightNew; }
            set
            {
                m_decProductWeightNew = value;
                RaisePropertyChanged("ProductWeightNew");
            }
        }
        #endregion
        
        #region ProductTraceable
        private bool m_blnProductTraceable = true;
        /// <summary>
        /// Starts as true. Its setter re-evaluates which entries may be edited, and so does
        /// ProductWeightBased's, so the flags follow whichever is assigned last.
        /// </summary>
        public bool ProductTraceable
        {
            get { return m_blnProductTraceable; }
            set
            {
                m_blnProductTraceable = value;
                RaisePropertyChanged("ProductTraceable");
                UpdateManualEntry();
            }
        }
        #endregion

        #region ProductDefaultLocationID
        private long m_lngProductDefaultLocationID;
        public long ProductDefaultLocationID
        {
            get
            {
                return m_lngProductDefaultLocationID;
            }
            set
            {
                m_lngProductDefaultLocationID = value;
                RaisePropertyChanged("ProductDefaultLocationID");
            }
        }
        #endregion

        #region ProductWeightBased
        private bool m_blnProductWeightBased;
        public bool ProductWeightBased
        {
            get { return m_blnProductWeightBased; }
            set
            {
                m_blnProductWeightBased = value;
                RaisePropertyChanged("ProductWeightBased");
                UpdateManualEntry();
            }
        }
        #endregion

        #region SerialNo
        private string m_strSerialNo = String.Empty;
        /// <summary>
        /// Starts as the serial parsed from the barcode and is replaced by the matching
        /// TransactionID text. InsertRecord compares it to tell apart checks that share one scanned
        /// barcode.
        /// </summary>
        public string SerialNo
        {
            get { return m_strSerialNo; }
            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged("SerialNo");
            }
        }
        #endregion

        #region ScannedBarcode
        private string m_strScannedBarcode = "";
        /// <summary>
        /// Full barcode text; for traceable products it is the key used to reject a barcode that
        /// was already scanned.
        /// </summary>
        public string ScannedBarcode
        {
            get { return m_strScannedBarcode; }
            set
            {
                m_strScannedBarcode = value;
                RaisePropertyChanged("ScannedBarcode");
            }
        }
        #endregion

        #region EnableManualQtyEntry
        private bool m_blnEnableManualQtyEntry;
        public bool EnableManualQtyEntry
        {
            get { return m_blnEnableManualQtyEntry; }
            set
            {
                m_blnEnableManualQtyEntry = value;
                RaisePropertyChanged("EnableManualQtyEntry");
            }
        }
        #endregion

        #region EnableManualWgtEntry
        private bool m_blnEnableManualWgtEntry;
        public bool EnableManualWgtEntry
        {
            get { return m_blnEnableManualWgtEntry; }
            set
            {
                m_blnEnableManualWgtEntry = value;
                RaisePropertyChanged("EnableManualWgtEntry");
            }
        }
        #endregion

        /// <summary>
        /// Homestyle allows editing both values. Traceable allows neither, since its count comes
        /// from scanned serials. Weight-based allows weight only, and everything else allows
        /// quantity only.
        /// </summary>
        private void UpdateManualEntry()
        {
            if (IsHomestyle)
            {
                EnableManualQtyEntry = true;
                EnableManualWgtEntry = true;
                return;
            }

            if (ProductTraceable == true)
            {
                EnableManualQtyEntry = false;
                EnableManualWgtEntry = false;
                return;
            }

            if (ProductWeightBased == true)
            {
                EnableManualQtyEntry = false;
                EnableManualWgtEntry = true;
                return;
            }

            EnableManualQtyEntry = true;
            EnableManualWgtEntry = false;
        }

        /// <summary>
        /// Clears the visible product and counts, but not the local checks, SerialNo,
        /// ScannedBarcode, the other product detail fields, IsByLocation, SelectedLocation or the
        /// stored product-wide level.
        /// </summary>
        private void ResetValues()
        {
            ProductCode = "";
            ProductBarcode = "";
            ProductDesc = "";
            ProductQty = 0;
            ProductWeight = 0;
            ProductQtyNew = 0;
            ProductWeightNew = 0;
            LevelLocation = null;
            AllLocation = false;
            Message = "";
            ShowProductLayout = false;
        }
        #endregion

        /// <summary>
        /// Resolves a scanned or typed code to a product and adds it to the local count. Traceable
        /// products store one local check per scanned carton, each carton of a pallet its own.
        /// Non-traceable products accumulate into one check per product and location.
        /// </summary>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // The finally at the end closes this loading screen on every path, including
                // validation messages and the "Invalid Code!" error.
                await this.ScreenLoading("Please wait...");

                // Cleared before parsing so a failed lookup does not leave the previous product or
                // message showing.
                this.ShowProductLayout = false;
                this.Message = string.Empty;

                // A null result means the code was not recognised and ends with "Invalid Code!". A
                // ProductNotFoundException thrown anywhere in this try goes to the association
                // branch below.
                ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);

                if (pbeBarcode != null)
                {
                    using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        try
                        {
                            this.ProductBarcode = pbeBarcode.ProductEANBarcode;
                            this.ProductCode = pbeBarcode.ProductCode;
                            this.SerialNo = pbeBarcode.SerialNo.ToString();
                            this.ScannedBarcode = pbeBarcode.FullBarcode;

                            //get product item details from SQL server into product levels page
                            await GetProductSQL(this.ProductCode);

                            // Runs after GetProductSQL because it needs the loaded piece settings.
                            // Example: barcode quantity 2 with ProductPieces 12 becomes 24.
                            if (this.ProductPiecesDependant && this.ProductPieces > 0)
                            {
                                pbeBarcode.ProductQty *= this.ProductPieces;
                            }

                            // Traceable path: a barcode already held in a local check is rejected,
                            // and a location or All must be chosen.
                            if (this.ProductTraceable == true)
                            {
                                //Traceable
                                if (await App.Database.ProductLevelCheckByScannedBarcode(this.ScannedBarcode) == true)
                                {
                                    throw new AlertException("Barcode already scanned!");
                                }

                                if (this.AllLocation == false && this.LevelLocation == null)
                                {
                                    // A MessageException is shown inline through Message, not as a
                                    // dialog.
                                    throw new MessageException("Please select a level location or All!");
                                }

                                // A pallet becomes one local check per transaction on it. Each
                                // check holds that transaction's pieces, or 1, and its net weight.
                                if (pbeBarcode.IsPallet == true)
                                {
                                    //pallets with serial no
                                    List<Transaction> trList = DBSQLPalletDetail.GetPalletTransactions(scConnection, pbeBarcode.PalletNo);

                                    foreach (Transaction tTransaction in trList)
                                    {
                                        // SerialNo is changed before InsertRecord, so each pallet
                                        // line gets its own check under the same scanned barcode.
                                        this.SerialNo = tTransaction.TransactionID.ToString();
                                        ProductLevelCheck plcProdLevelCheck = await this.InsertRecord();

                                        if (this.ProductPiecesDependant)
                                        {
                                            // Assigned, not added, because each check stands for
                                            // exactly one transaction.
                                            plcProdLevelCheck.Qty = tTransaction.TransactionPieces;
                                        }
                                        else
                                        {
                                            plcProdLevelCheck.Qty = 1;
                                        }
                                        plcProdLevelCheck.Weight = tTransaction.TransactionNetWeight;

                                        await App.Database.UpdateProductLevelCheck(plcProdLevelCheck);
                                    }
                                }
                                else
                                {
                                    // A single carton is recorded only when the barcode carries a
                                    // non-blank serial. Without one, nothing is stored and only
                                    // the totals are refreshed.
                                    if (!string.IsNullOrWhiteSpace(this.SerialNo))
                                    {
                                        Transaction tTransaction = DBSQLTransaction.GetTransactionByID(scConnection, pbeBarcode);

                                        if (tTransaction == null)
                                        {
                                            throw new AlertException("Serial no (" + this.SerialNo + ") not found!");
                                        }

                                        // The serial is replaced with the TransactionID text,
                                        // which UpdateLevel later converts back to a number and
                                        // passes to SetAsUnSold.
                                        this.SerialNo = tTransaction.TransactionID.ToString();
                                        ProductLevelCheck plcProdLevelCheck = await this.InsertRecord();

                                        if (this.ProductPiecesDependant)
                                        {
                                            plcProdLevelCheck.Qty = tTransaction.TransactionPieces;
                                        }
                                        else
                                        {
                                            plcProdLevelCheck.Qty = 1;
                                        }
                                        plcProdLevelCheck.Weight = tTransaction.TransactionNetWeight;

                                        await App.Database.UpdateProductLevelCheck(plcProdLevelCheck);
                                    }
                                }

                                // Rebuilds the counted totals on screen from the local checks.
                                await this.GetNewLevel();
                            }
                            else
                            {
                                //Non-Traceable
                                if (this.LevelLocation == null)
                                {
                                    // Non-traceable counts need a specific location; All is not
                                    // accepted here.
                                    throw new MessageException("Please select a level location!");
                                }

                                // Every line on the pallet adds into the single check for this
                                // product and location, because InsertRecord finds the same record
                                // on each pass. Example: 3 lines of 4 pieces at 2.5 kg each add 12
                                // to Qty and 7.5 to Weight.
                                if (pbeBarcode.IsPallet == true)
                                {
                                    //pallets with no serial no
                                    List<Transaction> trList = DBSQLPalletDetail.GetPalletTransactions(scConnection, pbeBarcode.PalletNo);

                                    foreach (Transaction tTransaction in trList)
                                    {
                                        ProductLevelCheck plcProdLevelCheck = await this.InsertRecord();

                                        if (this.ProductPiecesDependant)
                                        {
                                            plcProdLevelCheck.Qty += tTransaction.TransactionPieces;
                                        }
                                        else
                                        {
                                            plcProdLevelCheck.Qty += 1;
                                        }

                                        // A line with no positive net weight falls back to the
                                        // fixed weight; if that is also zero, the weight is
                                        // unchanged.
                                        if (tTransaction.TransactionNetWeight > 0)
                                        {
                                            plcProdLevelCheck.Weight += tTransaction.TransactionNetWeight;
                                        }
                                        else if (this.ProductFixWeight > 0)
                                        {
                                            plcProdLevelCheck.Weight += this.ProductFixWeight;
                                        }

                                        await App.Database.UpdateProductLevelCheck(plcProdLevelCheck);
                                    }
                                }
                                else
                                {
                                    //non-traceable with no serial nos
                                    ProductLevelCheck plcProdLevelCheck = await this.InsertRecord();

                                    // In pieces mode the barcode quantity, already multiplied
                                    // above, is added: barcode quantity 2 with 12 pieces adds 24.
                                    // Otherwise each scan adds 1.
                                    if (this.ProductPiecesDependant)
                                    {
                                        plcProdLevelCheck.Qty += pbeBarcode.ProductQty;
                                    }
                                    else
                                    {
                                        plcProdLevelCheck.Qty += 1;
                                    }

                                    // The barcode's weight is used when positive, then the fixed
                                    // weight; otherwise the weight is unchanged.
                                    if (pbeBarcode.ProductWeight > 0)
                                    {
                                        plcProdLevelCheck.Weight += pbeBarcode.ProductWeight;
                                    }
                                    else if (this.ProductFixWeight > 0)
                                    {
                                        plcProdLevelCheck.Weight += this.ProductFixWeight;
                                    }

                                    await App.Database.UpdateProductLevelCheck(plcProdLevelCheck);
                                }

                                await this.GetNewLevel();
                            }

                            // Syncing the old quantity stops ReCalculateWeight from treating the
                            // new scan total as a manual edit.
                            this.ProductQtyOld = this.ProductQtyNew;
                            if (this.ChangeProductLevel == true)
                            {
                                if (this.NewQtyEntry != null)
                                {
                                    this.NewQtyEntry.Focus();
                                }
                            }

                            // Reached only when the product loaded and the scan was stored without
                            // an exception.
                            this.EmitSuccess();
                        }
                        finally
                        {
                            // The connection is closed here as well as disposed by the using
                            // block.
                            scConnection.Close();
                        }
                    }
                }
                else
                {
                    await this.Error("Error", "Invalid Code!", "OK");
                }
            }
            catch (MessageException exc)
            {
                this.Message = exc.Message;
                this.EmitAlert();
            }
            catch (ProductNotFoundException exc)
            {
                // Master operators, or everyone when AllowAllUsersToAssociate is set, may open the
                // supplier barcode association page with the raw barcode and symbology. Others get
                // an error naming the barcode.
                if (AppSettings.Instance.Operator.OperatorMaster == true || AppSettings.Instance.AllowAllUsersToAssociate)
                {
                    if (await this.Alert("Alert", exc.Message, "Yes", "No"))
                    {
                        // This loading screen is closed by the outer finally once navigation
                        // returns.
                        await this.ScreenLoading("Loading...");

                        FullBarcode fbFullBarcode = new FullBarcode()
                        {
                            Barcode = strBarcode,
                            SymbolName = strSymbolName
                        };

                        await CoreMethods.PushPageModel<SupplierBarcodeAssociationPageModel>(fbFullBarcode, false, true);
                    }
                }
                else
                {
                    await this.Error("Error", "The Barcode (" + strBarcode + ") could not be found on your system, please see your supervisor", "OK");
                }
            }
            catch (Exception exc)
            {
                // Any other failure, including AlertExceptions from the duplicate and serial
                // checks, is reported here.
                await this.ManageExceptions(exc, "Retrieving product information has failed!", true);
            }
            finally
            {
                this.ScreenFinished();
            }
        }

        #region MyMethods

        /// <summary>
        /// Fills the product fields from the first row of GetFullProductByProductCode. It then
        /// refreshes the current level and the counted totals; if no row comes back, it shows
        /// "Invalid Code!" and sets nothing.
        /// </summary>
        private async Task GetProductSQL(string strProductCode)
        {
            DataTable dtDataTable = DBSQLProduct.GetFullProductByProductCode(strProductCode);

            if (dtDataTable.Rows.Count > 0)
            {
                ProductDescription = dtDataTable.Rows[0]["fldProductDescription"].ToString();
                // Example: code "ABC1" with description "Bolt" gives "ABC1 - Bolt".
                ProductDesc = strProductCode + " - " + ProductDescription;

                //Setting values
                m_decProductLevel = GeneralMethods.ParseDecimal(dtDataTable.Rows[0]["fldProductLevel"].ToString());
                m_decProductLevelWeight = GeneralMethods.ParseDecimal(dtDataTable.Rows[0]["fldProductLevelWeight"].ToString());
                // ChangeLevelByLocation is async void and is not awaited. The displayed current
                // level is set once its connection opens, possibly after the rest of this method
                // has run.
                ChangeLevelByLocation();

                SupplierName = dtDataTable.Rows[0]["fldSupplierName"].ToString();
                ProductCost = Converters.ConvertToDecimal(dtDataTable.Rows[0]["fldProductValue"].ToString());
                ProductPrice = Converters.ConvertToDecimal(dtDataTable.Rows[0]["fldProductPrice"].ToString());
                UnitOfMeasure = dtDataTable.Rows[0]["fldPackageDescription"].ToString();
                ProductSize = Converters.ConvertToInteger(dtDataTable.Rows[0]["fldProductShelfSize"].ToString());
                ProductFixWeight = Converters.ConvertToDecimal(dtDataTable.Rows[0]["fldProductFixWeight"].ToString());
                // The string round trip rounds to three decimals: 1.23456 becomes "1.235" and then
                // 1.235.
                ProductFixWeight = Converters.ConvertToDecimal(ProductFixWeight.ToString("F3"));
                ProductPiecesDependant = Converters.ConvertToBoolean(dtDataTable.Rows[0]["fldProductPiecesDependent"].ToString());
                ProductPieces = Converters.ConvertToInteger(dtDataTable.Rows[0]["fldProductPieces"].ToString());
                ProductTraceable = Converters.ConvertToBoolean(dtDataTable.Rows[0]["ProductTraceble"].ToString());
                ProductDefaultLocationID = Converters.ConvertToLong(dtDataTable.Rows[0]["ProductDefaultLocationID"].ToString());

                // A null weight-based column counts as not weight-based.
                if (dtDataTable.Rows[0].IsNull("fldProductWeightBase"))
                {
                    ProductWeightBased = false;
                }
                else
                {
                    ProductWeightBased = Converters.ConvertToBoolean(dtDataTable.Rows[0]["fldProductWeightBase"].ToString());
                }

                ShowProductLayout = true;

                //Resetting Textbox to Empty
                EnteredProductCode = "";

                // Shows whatever is already counted locally for this product, so scanning it again
                // continues the earlier tally.
                await GetNewLevel();
            }
            else
            {
                await Error("Error", "Invalid Code!", "OK");
            }
        }

        /// <summary>
        /// Find-or-create for the local check the current scan belongs to. A new record is inserted
        /// at once with zero Qty and Weight; callers then add or assign the counts and save them
        /// with UpdateProductLevelCheck.
        /// </summary>
        private async Task<ProductLevelCheck> InsertRecord()
        {
            ProductLevelCheck plcProductLevelCheck;
            if (this.ProductTraceable == true)
            {
                // Traceable checks are looked up by the scanned barcode and serial no. Non-traceable
                // checks are looked up by product and location.
                plcProductLevelCheck = await App.Database.GetProductLevelCheckByScannedBarcode(this.ScannedBarcode);
                if (plcProductLevelCheck != null && plcProductLevelCheck.SerialNo != this.SerialNo)
                {
                    plcProductLevelCheck = null;
                }
            }
            else
            {
                if (this.LevelLocation == null)
                {
                    // Non-traceable counts without a location have nowhere to go. UpdateRecord
                    // handles the null; ProcessBarcode checks LevelLocation before calling.
                    return null;
                }

                plcProductLevelCheck = await App.Database.GetProductLevelCheckByCode(this.ProductCode, this.LevelLocation.PalletLocationID);
            }

            if (plcProductLevelCheck == null)
            {
                plcProductLevelCheck = new ProductLevelCheck();
                plcProductLevelCheck.ID = Guid.NewGuid();
                plcProductLevelCheck.ProductCode = this.ProductCode;
                plcProductLevelCheck.ProductBarcode = this.ProductBarcode;
                plcProductLevelCheck.ProductDescription = this.ProductDesc;
                plcProductLevelCheck.Qty = 0;
                plcProductLevelCheck.Weight = 0;
                plcProductLevelCheck.DateEntered = DateTime.Now;
                plcProductLevelCheck.SerialNo = this.SerialNo;
                plcProductLevelCheck.BarcodeScanned = this.ScannedBarcode;

                // With no location chosen, as for traceable scans under All, LocationID keeps its
                // initial value.
                if (this.LevelLocation != null)
                {
                    plcProductLevelCheck.LocationID = this.LevelLocation.PalletLocationID;
                }

                await App.Database.InsertProductLevelCheck(plcProductLevelCheck);
            }

            return plcProductLevelCheck;
        }

        /// <summary>
        /// Returns every local check for the product across all locations. It throws AlertException
        /// when there is nothing to update, and for non-traceable products also when no location is
        /// chosen.
        /// </summary>
        private async Task<List<ProductLevelCheck>> GetLevels()
        {
            List<ProductLevelCheck> plcLevels;
            if (this.ProductTraceable == true)
            {
                plcLevels = await App.Database.GetProductLevelChecks(this.ProductCode);

                if (plcLevels.Count == 0)
                {
                    throw new AlertException("No product levels to update. Please scan a valid serial no!");
                }
            }
            else
            {
                // Saves the on-screen new values into the check for the current LevelLocation
                // first, so manual edits are included. With no location this saves nothing, and
                // the empty-list error is checked before the location error.
                await this.UpdateRecord();
                plcLevels = await App.Database.GetProductLevelChecks(this.ProductCode);

                if (plcLevels.Count == 0)
                {
                    throw new AlertException("No product levels to update!");
                }

                if (this.LevelLocation == null)
                {
                    throw new AlertException("Please select a level location!");
                }
            }

            return plcLevels;
        }

        /// <summary>
        /// Traceable products sum every check for the product under All, or only the selected
        /// location's checks; with neither set, location -1 is used. Non-traceable products read
        /// the single check for product and location. Example: three checks of Qty 1 weighing 2.1,
        /// 2.3 and 1.9 give 3 and 6.3.
        /// </summary>
        private async Task GetNewLevel()
        {
            // Zeroed first so that if a lookup throws, stale totals from another product are not
            // left on screen.
            this.ProductQtyNew = 0;
            this.ProductWeightNew = 0;

            long lngLocationID = -1;

            if (this.LevelLocation != null)
            {
                lngLocationID = this.LevelLocation.PalletLocationID;
            }

            if (this.ProductTraceable == true)
            {
                List<ProductLevelCheck> plcLevels;
                if (this.AllLocation == true)
                {
                    plcLevels = await App.Database.GetProductLevelChecks(this.ProductCode);
                }
                else 
                {
                    plcLevels = await App.Database.GetProductLevelChecks(this.ProductCode, lngLocationID);
                }

                if (plcLevels.Count > 0)
                {
                    this.ProductQtyNew = plcLevels.Sum(i => i.Qty);
                    this.ProductWeightNew = plcLevels.Sum(i => i.Weight);
                }
                else
                {
                    this.ProductQtyNew = 0;
                    this.ProductWeightNew = 0;
                }
            }
            else
            {
                ProductLevelCheck plcProductLevelCheck = await App.Database.GetProductLevelCheckByCode(this.ProductCode, lngLocationID);
                if (plcProductLevelCheck != null)
                {
                    this.ProductQtyNew = plcProductLevelCheck.Qty;
                    this.ProductWeightNew = plcProductLevelCheck.Weight;
                }
                else
                {
                    this.ProductQtyNew = 0;
                    this.ProductWeightNew = 0;
                }
            }
        }

        /// <summary>
        /// Called from outside after the new quantity changes. It sets weight to fixed weight times
        /// quantity only when the quantity differs from the last one seen: 1.250 × 8 = 10.000. With
        /// no fixed weight, the weight is left as it is.
        /// </summary>
        public void ReCalculateWeight()
        {
            if (this.ProductQtyNew != this.ProductQtyOld)
            {
                if (this.ProductFixWeight > 0)
                {
                    this.ProductWeightNew = this.ProductFixWeight * this.ProductQtyNew;
                }

                //Always leave this to the last, otherwise volume will be 0.
                this.ProductQtyOld = this.ProductQtyNew;
            }
        }

        /// <summary>
        /// Shows the product-wide level when IsByLocation is off, or loads the level and weight for
        /// SelectedLocation, using -1 when none is chosen. Errors are reported here because callers
        /// cannot await an async void method.
        /// </summary>
        public async void ChangeLevelByLocation()
        {
            try
            {
                long lngLocationID = -1;

                if (this.SelectedLocation != null)
                {
                    lngLocationID = this.SelectedLocation.PalletLocationID;
                }

                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    try
                    {
                        // The connection is opened even on this path. Returning inside the try
                        // still runs the finally, so it is closed.
                        if (this.IsByLocation == false)
                        {
                            this.ProductQty = m_decProductLevel;
                            this.ProductWeight = m_decProductLevelWeight;
                            return;
                        }

                        this.ProductQty = await DBSQLProduct.GetCurrentLevelAsync(scConnection, this.ProductCode, lngLocationID);
                        this.ProductWeight = await DBSQLProduct.GetCurrentWeightLevelAsync(scConnection, this.ProductCode, lngLocationID);
                    }
                    finally
                    {
                        scConnection.Close();
                    }
                }
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "Unable to retrieve data!", true);
            }
        }

        /// <summary>
        /// Refreshes the counted totals after LevelLocation or All changes, reporting errors itself
        /// since it is async void.
        /// </summary>
        public async void ChangeNewLevelByLocation()
        {
            try
            {
                await GetNewLevel();
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "Unable to retrieve data!", true);
            }
        }
        
        /// <summary>
        /// Finds or creates the check for the current scan context and overwrites its counts with
        /// the on-screen new values. It returns null when a non-traceable product has no
        /// LevelLocation. In this class it is called only from GetLevels' non-traceable branch.
        /// </summary>
        public async Task<ProductLevelCheck> UpdateRecord()
        {
            ProductLevelCheck plcProductLevelCheck = await this.InsertRecord();

            if (plcProductLevelCheck != null)
            {
                plcProductLevelCheck.Qty = this.ProductQtyNew;
                plcProductLevelCheck.Weight = this.ProductWeightNew;
                await App.Database.UpdateProductLevelCheck(plcProductLevelCheck);
            }

            return plcProductLevelCheck;
        }
        #endregion

        /// <summary>
        /// The command handlers are async void and show their own errors, so nothing thrown in them
        /// reaches the command.
        /// </summary>
        public ProductLevelPageModel()
        {
            m_blnScannerBusy = false;

            this.BarcodeEnteredCommand = new Command<string>(BarcodeEntered);
            this.ClearCommand = new Command(Clear);
            this.ItemLookupCommand = new Command(ItemLookUp);
            this.UpdateLevelCommand = new Command(UpdateLevel);
        }

        /// <summary>
        /// Loads locations from the local database synchronously. Setting IsByLocation to false
        /// clears SelectedLocation and shows the stored product-wide level, which is zero until a
        /// product loads.
        /// </summary>
        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                this.PalletLocations = new ObservableRangeCollection<PalletLocation>(App.Database.GetPalletLocations());

                this.IsByLocation = false;
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Runs when a pushed page returns. A Product from the lookup page is processed as if its
        /// EAN barcode had been typed, with no symbology. ProcessBarcode opens and closes its own
        /// loading screen inside this one.
        /// </summary>
        public override async void ReverseInit(object returnedData)
        {
            await this.ScreenLoading("Loading...");

            base.ReverseInit(returnedData);

            try
            {
                if (returnedData is Product)
                {
                    Product pro = returnedData as Product;
                    await this.ProcessBarcode(pro.ProductEANBarcode, "");
                }
            }
            catch (Exception exc)
            {
                await this.ManageExceptions(exc, "Loading product information has failed!", true);
            }
            finally
            {
                this.ScreenFinished();
            }
        }
    }
}
