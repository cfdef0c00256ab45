/*
 * Drives a stock-check screen that compares the cartons physically found in one pallet location
 * for one product with the backend's list of available stock. Once a product and location are
 * chosen, Start (or the first scan) loads the cartons kept in the local database and the backend's
 * available IDs. Every backend ID not on screen is then treated as sold. Scans, typed serials and
 * non-traceable quantities add cartons through ProcessTransaction, while Delete and Clear remove
 * cartons and move their IDs to SoldIDs. Commit sends the sold IDs and the on-screen IDs to the
 * backend, refreshes the product level, empties the local cartons and starts the count again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;

namespace Valtatia.PCS.Mobile.Views.Products
{
    /// <summary>
    /// Page model for the product location page; it also receives scanner input through
    /// BarcodeScanned.
    /// </summary>
    public class ProductLocationPageModel : BasePageModel, IBarcodeListener
    {           
        /// <summary>
        /// -1 means no row is selected; Delete checks the range and sets it back to -1 afterwards.
        /// </summary>
        private int m_intItemIndex = -1; //Selected Sales Order Item Index        
        /// <summary>
        /// Set while a scan is being processed; scans that arrive meanwhile are dropped, not
        /// queued.
        /// </summary>
        private bool m_blnScannerBusy;

        /// <summary>
        /// Cartons shown on screen, mirrored in the local database; their TransactionIDs form
        /// CartonIDs, the stock counted as present.
        /// </summary>
        private ObservableRangeCollection<Carton> m_lstCartons = new ObservableRangeCollection<Carton>();
        private List<PalletLocation> m_lstPalletLocations = new List<PalletLocation>();

        /// <summary>
        /// Set by SetLevel whenever cartons are loaded or changed, and cleared by Reset.
        /// EnterSerial refuses to run while it is clear, and ProcessBarcode and ReverseInit load
        /// cartons first when it is clear.
        /// </summary>
        private bool m_blnStarted;
        private PalletLocation m_plSelectedLocation;
        private Product m_pSelectedProduct;
        private string m_strSerialNo = string.Empty;

        /// <summary>
        /// Replaced by GetCurrentCartons on each start; its count is shown as CurrentLevel.
        /// </summary>
        private List<long> m_lstOriginalUnSoldIDs = new List<long>(); //IDs for the whole product/location before deleting/adding

        /// <summary>
        /// Built as the original IDs minus those on screen, then kept in step: Delete and Clear add
        /// IDs and ProcessTransaction removes them. Commit passes it to Transaction.ProductCheck.
        /// </summary>
        private List<long> m_lstSoldIDs = new List<long>(); //IDs SOLD for the product/location

        //Number of cartons on the screenx
        private int m_intCurrentLevel;
        /// <summary>
        /// NewLevel is the number of cartons on screen, while CurrentLevel is the backend count
        /// taken at start; only SetLevel sets them.
        /// </summary>
        private int m_intNewLevel;

        /// <summary>
        /// Flags read by the command predicates; Delete and EnterSerial clear their own flag while
        /// running so the button cannot fire twice.
        /// </summary>
        private bool m_blnDeleteCommandCanExecute = true;

        private bool m_blnEnterSerialCommandCanExecute = true;

        private bool m_blnItemLookupCommandCanExecute = true;

        /// <summary>
        /// Start and Commit begin disabled and are enabled by SetButtons once both a product and a
        /// location are selected.
        /// </summary>
        private bool m_blnStartCommandCanExecute;

        private bool m_blnCommitCommandCanExecute;

        private bool m_blnClearCommandCanExecute = true;        

        /// <summary>
        /// Each command reads its enabled state from a flag, so a flag change shows only after
        /// ChangeCanExecute is called on that command.
        /// </summary>
        public ProductLocationPageModel()
        {
            DeleteCommand = new Command(Delete, () => m_blnDeleteCommandCanExecute);
            EnterSerialCommand = new Command(EnterSerial, () => m_blnEnterSerialCommandCanExecute);
            ItemLookupCommand = new Command(ItemLookup, () => m_blnItemLookupCommandCanExecute);
            StartCommand = new Command(Start, () => m_blnStartCommandCanExecute);
            CommitCommand = new Command(Commit, () => m_blnCommitCommandCanExecute);
            ClearCommand = new Command(Clear, () => m_blnClearCommandCanExecute);
        }
        
        /// <summary>
        /// Called by the scanner; it is async void, so ProcessBarcode handles its own exceptions in
        /// its catch blocks.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                // Set before the first await so a second scan arriving while this one waits is
                // ignored; the finally clears it even when processing fails.
                m_blnScannerBusy = true;

                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        /// <summary>
        /// When false, SetProduct picks the location automatically from the product's category.
        /// </summary>
        public bool AllowSelectLocation => AppSettings.Instance.PlUStocktakeByLocationAllowSelectLocation;

        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged(nameof(ItemIndex));
            }
        }

        public ObservableRangeCollection<Carton> Cartons
        {                                                                              
            get { return m_lstCartons; }
            set
            {                
                m_lstCartons = value;
                RaisePropertyChanged(nameof(Cartons));
            }
        }

        public List<PalletLocation> PalletLocations
        {
            get { return m_lstPalletLocations; }
            set
            {
                m_lstPalletLocations = value;
                RaisePropertyChanged(nameof(PalletLocations));
            }
        }

        /// <summary>
        /// Changing the location re-evaluates whether Start and Commit may run.
        /// </summary>
        public PalletLocation SelectedLocation
        {
            get { return m_plSelectedLocation; }
            set
            {
                m_plSelectedLocation = value;
                SetButtons();

                RaisePropertyChanged(nameof(SelectedLocation));
            }
        }

        /// <summary>
        /// Changing the product re-evaluates whether Start and Commit may run.
        /// </summary>
        public Product SelectedProduct
        {
            get { return m_pSelectedProduct; }
            set
            {
                m_pSelectedProduct = value;
                SetButtons();

                RaisePropertyChanged(nameof(SelectedProduct));
            }
        }

        public string SerialNo
        {
            get { return m_strSerialNo; }
            set
            {
                m_strSerialNo = value;
                RaisePropertyChanged(nameof(SerialNo));
            }
        }

        public int CurrentLevel
        {
            get { return m_intCurrentLevel; }
            set
            {
                m_intCurrentLevel = value;
                RaisePropertyChanged(nameof(CurrentLevel));
            }
        }

        public int NewLevel
        {
            get { return m_intNewLevel; }
            set
            {
                m_intNewLevel = value;
                RaisePropertyChanged(nameof(NewLevel));
            }
        }

        public List<long> SoldIDs
        {
            get { return m_lstSoldIDs; }
            set
            {
                m_lstSoldIDs = value;
                RaisePropertyChanged(nameof(SoldIDs));
            }
        }

        /// <summary>
        /// Built afresh on each read from the on-screen cartons, so each caller gets a snapshot.
        /// </summary>
        public List<long> CartonIDs => m_lstCartons.Select(c => c.TransactionID).ToList();

        public Command DeleteCommand { get; }

        private async void Delete()
        {
            //Disable            
            m_blnDeleteCommandCanExecute = false;
            // ChangeCanExecute makes the bound button re-query the flag that was just cleared.
            DeleteCommand.ChangeCanExecute();

            try
            {
                // Guards against no selection (-1) and against an index past the end of the list.
                if ((ItemIndex > -1) && (ItemIndex < Cartons.Count))
                {
                    //check deleting item out of cartonIDs which were SOLD from list
                    long lngID = Cartons[ItemIndex].TransactionID;
                    // The ID is marked sold before the local delete, so Commit passes it to
                    // ProductCheck even when it was not in the backend's original list; Contains
                    // keeps duplicates out.
                    if (!m_lstSoldIDs.Contains(lngID))
                    {
                        m_lstSoldIDs.Add(lngID);
                    }

                    // The database delete comes before the list removal, so a failure here leaves
                    // the carton listed.
                    await App.Database.DeleteCarton(Cartons[ItemIndex]);
                    Cartons.RemoveAt(ItemIndex);
                    // Refreshes NewLevel to match the shorter list.
                    SetLevel();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                //Screen finished
                ScreenFinished();

                //Enable
                m_blnDeleteCommandCanExecute = true;
                DeleteCommand.ChangeCanExecute();

                // Clearing the selection stops a later Delete from removing whichever carton has
                // moved into this index.
                ItemIndex = -1;
            }
        }

        public Command EnterSerialCommand { get; }

        private async void EnterSerial()
        {
            //Disable            
            m_blnEnterSerialCommandCanExecute = false;
            EnterSerialCommand.ChangeCanExecute();            

            try
            {                                
                // The checks run in order and the first failure is shown as an alert. The started
                // flag is required because SoldIDs and the original ID list exist only after a
                // load.
                if (!m_blnStarted)
                {
                    throw new AlertException("Please press Get Level!");
                }

                if (SelectedProduct is null)
                {
                    throw new AlertException("Please select a product!");
                }

                if (SelectedLocation is null)
                {
                    throw new AlertException("Please select a location!");
                }

                // Any negative result is rejected as an invalid serial.
                long lngSerialNo = Converters.ConvertToLong(SerialNo);

                if (lngSerialNo < 0)
                {
                    throw new AlertException("Serial No (" + SerialNo + ") is invalid!");
                }

                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    // Before it is counted, the serial must exist in the backend, sit in the
                    // selected location and belong to the selected product.
                    Transaction tTransaction = await DBSQLTransaction.GetTransactionBySerialAsync(scConnection, lngSerialNo);

                    if (tTransaction is null)
                    {
                        throw new AlertException("Serial No (" + SerialNo + ") could not be found!");
                    }

                    //Check transaction in location selected
                    long lngLocationID = await DBSQLTransactionAdditional.GetPalletLocationIDAsync(scConnection, tTransaction.TransactionID);

                    if (SelectedLocation.PalletLocationID != lngLocationID)
                    {
                        throw new AlertException("Serial No (" + SerialNo + ") not in location (" + SelectedLocation.PalletLocationDescription + ")!");
                    }

                    if (!SelectedProduct.ProductCode.Equals(tTransaction.ProductCode))
                    {
                        throw new AlertException("Serial No (" + SerialNo + ") is not product (" + SelectedProduct.ProductCode + ")!");
                    }

                    //Process transaction                    
                    await ProcessTransaction(tTransaction.TransactionID, tTransaction.ProductCode, tTransaction.TransactionDateTime, tTransaction.TransactionNetWeight, SelectedLocation.PalletLocationID);

                    // Reached only when ProcessTransaction succeeds; when anything throws earlier,
                    // the using block still disposes the connection.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {
                //Enable
                m_blnEnterSerialCommandCanExecute = true;
                // Re-enables the button; the serial field is then cleared whether the entry
                // succeeded or failed.
                EnterSerialCommand.ChangeCanExecute();

                //Reset
                SerialNo = string.Empty;
            }
        }

        /// <summary>
        /// The setter both stores the flag and refreshes the command, unlike the raw fields that
        /// Delete and EnterSerial set.
        /// </summary>
        public bool ItemLookupCommandCanExecute
        {
            get { return m_blnItemLookupCommandCanExecute; }
            set
            {
                m_blnItemLookupCommandCanExecute = value;
                ItemLookupCommand.ChangeCanExecute();
            }
        }

        public Command ItemLookupCommand { get; }

        /// <summary>
        /// Opens the product list; a Product handed back from that page arrives in ReverseInit,
        /// which selects it and starts the count.
        /// </summary>
        private async void ItemLookup()
        {
            try
            {
                //items lookup
                await CoreMethods.PushPageModel<ProductPageModel>();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        public bool StartCommandCanExecute
        {
            get { return m_blnStartCommandCanExecute; }
            set
            {
                m_blnStartCommandCanExecute = value;
                StartCommand.ChangeCanExecute();
            }
        }

        public Command StartCommand { get; }

        /// <summary>
        /// Restarts the count from the local database and replaces the previous on-screen list.
        /// </summary>
        private async void Start()
        {
            try
            {
                //Loading overlay
                await ScreenLoading("Loading...");

                // Without both selections nothing is loaded, though the overlay is still shown and
                // then removed.
                if (SelectedProduct != null && SelectedLocation != null)
                {
                    //get cartons for this location/status from local db
                    //these cartons don't/can't necessarily have serial wgts, prods, dates, etc.
                    List<Carton> lstLocalCartons = await App.Database.GetCartons(SelectedProduct.ProductCode, SelectedLocation.PalletLocationID);

                    // Cartons must be loaded before GetCurrentCartons, which subtracts them from
                    // the backend IDs to build SoldIDs. Example: backend IDs {1,2,3} and local
                    // cartons {2,4} give SoldIDs {1,3}, CurrentLevel 3 and NewLevel 2.
                    Cartons = new ObservableRangeCollection<Carton>(lstLocalCartons);
                    await GetCurrentCartons();
                    
                    SetLevel();
                }                               
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {                
                //Screen finished
                ScreenFinished();
            }
        }

        public bool CommitCommandCanExecute
        {
            get { return m_blnCommitCommandCanExecute; }
            set
            {
                m_blnCommitCommandCanExecute = value;
                CommitCommand.ChangeCanExecute();
            }
        }

        public Command CommitCommand { get; }

        private async void Commit()
        {
            try
            {
                //Loading overlay
                await ScreenLoading("Loading...");

                // The count in the prompt is the on-screen carton count, the stock that will be
                // kept.
                if (await Alert("Alert", $"Are you sure you wish to commit ({CartonIDs.Count})?", "Yes", "No"))
                {
                    using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                    {
                        await scConnection.OpenAsync();

                        //SOLD
                        if (SoldIDs.Count > 0)
                        {
                            // Sold IDs are sent first and on-screen IDs second, both on the same
                            // open connection; the product level is recalculated after both.
                            await Transaction.ProductCheck(scConnection, SoldIDs);
                        }

                        //UNSOLD
                        if (CartonIDs.Count > 0)
                        {
                            // The on-screen IDs are sent along with the selected location's ID.
                            await Transaction.ProductUnSell(scConnection, CartonIDs, SelectedLocation.PalletLocationID);
                        }

                        //update product level
                        await DBSQLProduct.UpdateProductLevelByCode(scConnection, SelectedProduct.ProductCode);

                        //delete all active cartons from local db
                        await App.Database.DeleteAllCartons(SelectedProduct.ProductCode, SelectedLocation.PalletLocationID);
                        
                        //clear carton list
                        Cartons.Clear();

                        // Local cartons are removed only after every backend step has succeeded;
                        // an exception before that point jumps to the catch and leaves the list
                        // and the local cartons in place.
                        await Alert("Stock Commited");

                        //Check Stock
                        //Call start button functionality.
                        StartCommand.Execute(null);

                        // Start reloads the now empty local list and fresh backend IDs, giving new
                        // levels. It is async void and not awaited, so it carries on after this
                        // method has moved on to closing the connection and removing the overlay.
                        scConnection.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {                
                //Screen finished
                ScreenFinished();
            }
        }

        public bool ClearCommandCanExecute
        {
            get { return m_blnClearCommandCanExecute; }
            set
            {
                m_blnClearCommandCanExecute = value;
                ClearCommand.ChangeCanExecute();
            }
        }

        public Command ClearCommand { get; }

        private async void Clear()
        {
            try
            {
                //Loading overlay
                await ScreenLoading("Loading...");

                // With no cartons on screen, nothing is asked or changed.
                if (Cartons.Count > 0)
                {
                    if (await Alert("Alert", "Are you sure you wish to clear all?", "Yes", "No"))
                    {
                        // Clears only this product and location in the local db; the cleared
                        // cartons are added to SoldIDs.
                        foreach (Carton carton in Cartons)
                        {
                            // Cartons that were scanned but were not in the backend's original
                            // list also end up in SoldIDs.
                            if (!m_lstSoldIDs.Contains(carton.TransactionID))
                            {
                                m_lstSoldIDs.Add(carton.TransactionID);
                            }
                        }
                        // The local cartons are deleted after their IDs are recorded; SetLevel
                        // then shows NewLevel as 0.
                        await App.Database.DeleteAllCartons(SelectedProduct.ProductCode, SelectedLocation.PalletLocationID);
                        Cartons.Clear();
                        SetLevel();

                        await Alert("Cleared!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
            finally
            {                
                //Screen finished
                ScreenFinished();
            }
        }

        /// <summary>
        /// Process the barcode for stock location.
        /// </summary>
        /// <param name="strBarcode"></param>
        /// <param name="strSymbologyName"></param>
        /// <returns></returns>
        private async Task ProcessBarcode(string strBarcode, string strSymbologyName)
        {
            try
            {
                //Loading overlay
                await ScreenLoading("Loading...");

                //Parse Barcode
                ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbologyName, true);

                // A null parse result is reported as an invalid barcode.
                if (pbeBarcode is null)
                {
                    throw new AlertException("Barcode (" + strBarcode + ") is invalid!");
                }

                //set/check product               
                if (!await SetProduct(pbeBarcode.ProductCode))
                {
                    // SetProduct returns false when the user declines to switch product or to
                    // accept the found one; the scan is then dropped without an alert.
                    return;
                }

                //Check started
                if (!m_blnStarted)
                {
                    //Start, awaited so the carton list and SoldIDs are built before this scan
                    if (SelectedLocation != null)
                    {
                        // Runs the same steps as Start in the same order: local cartons, then
                        // backend IDs, then levels. Without a location nothing is loaded here.
                        List<Carton> lstLocalCartons = await App.Database.GetCartons(SelectedProduct.ProductCode, SelectedLocation.PalletLocationID);
                        Cartons = new ObservableRangeCollection<Carton>(lstLocalCartons);
                        await GetCurrentCartons();
                        SetLevel();
                    }
                }

                using (SqlConnection scConnection = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnection.OpenAsync();

                    // Traceable products are matched carton by carton from the barcode; others are
                    // counted by a typed quantity.
                    if (SelectedProduct.ProductTraceble)
                    {
                        // Looked up from the parsed barcode; a null result means no matching
                        // serial.
                        Transaction tTransaction = await DBSQLTransaction.FindTransactionObjectAsync(scConnection, pbeBarcode);

                        if (tTransaction is null)
                        {
                            throw new AlertException("Serial No (" + pbeBarcode.ProductSerialNo + ") could not be found!");
                        }

                        await ProcessTransaction(tTransaction.TransactionID, tTransaction.ProductCode, tTransaction.TransactionDateTime, tTransaction.TransactionNetWeight, SelectedLocation.PalletLocationID);

                        EmitSuccess();
                    }
                    else
                    {
                        //get qty.
                        int intQty = await InputNumber("Non-Traceable (" + pbeBarcode.ProductCode + ")", "Enter a qty.");

                        // Zero passes this check, but then no barcodes are taken and the no-stock
                        // alert follows.
                        if (intQty < 0)
                        {
                            throw new AlertException("Invalid qty!");
                        }

                        // Enough are read to pass over the entries already on screen.
                        pbeBarcode.ProductQty = intQty + CartonIDs.Count;

                        //get oldest stock from backend db
                        List<ProductBarcodeEntity> lstBarcodes = (await pbeBarcode.GetOldestBarcodesAsync(scConnection, SelectedLocation.PalletLocationID)).Where(b => !CartonIDs.Contains(b.SerialNo)).Take(intQty).ToList();
                        
                        // Example: qty 3 with 2 cartons on screen sets ProductQty to 5; after the
                        // on-screen serials are filtered out, at most 3 are kept. An empty result
                        // is an error, and a short one goes to the prompt below.
                        if (lstBarcodes.Count < 1)
                        {                            
                            throw new AlertException("Product (" + pbeBarcode.ProductCode + ") has no stock available in selected location (" + SelectedLocation.PalletLocationDescription + ")!");
                        }

                        // A shortfall only asks for confirmation; declining adds nothing, while
                        // continuing adds the cartons that were found.
                        if (lstBarcodes.Count != intQty)
                        {
                            if (!await YesNoMessage("Non Traceable (" + pbeBarcode.ProductCode + ")", $"Product ({pbeBarcode.ProductCode}) only has stock ({lstBarcodes.Count}) in selected location ({SelectedLocation.PalletLocationDescription}), Do you wish to continue?"))
                            {
                                return;
                            }
                        }

                        //process
                        foreach (ProductBarcodeEntity pbe in lstBarcodes)
                        {
                            // Weight comes from the scanned barcode, and so does the date when the
                            // barcode holds one (else the stock entry's), while each serial comes
                            // from the oldest stock entry.
                            await ProcessTransaction(pbe.SerialNo, pbeBarcode.ProductCode, pbe.ProductionDate.Value,  pbeBarcode.ProductWeight, SelectedLocation.PalletLocationID);
                        }

                        //Emit Success
                        EmitSuccess();
                    }

                    scConnection.Close();
                }
            }
            //allows to enter item, when not found
            catch (ProductNotFoundException pnfEx)
            {
                // A missing product takes its own path with the raw barcode and symbology instead
                // of the general error handling.
                await ProductNotFound(pnfEx, strBarcode, strSymbologyName);
            }
            catch (Exception ex)
            {
                // Other failures go to ManageExceptions with a fallback message.
                await ManageExceptions(ex, "An error has occured processing barcode!");
            }
            finally
            {                
                //Screen finished
                ScreenFinished();
            }
        }

        /// <summary>
        /// Shared by scans, typed serials and non-traceable quantities to add one carton: it saves
        /// the carton locally, puts it at the top of the list and takes its serial out of SoldIDs.
        /// </summary>
        private async Task ProcessTransaction(long lngSerialNo, string strCode, DateTime dtDate, decimal decWgt, long lngLocationID)
        {
            //Create carton
            Carton cCarton = new Carton()
            {
                TransactionID = lngSerialNo,
                ProductCode = strCode,                
                TransactionDateTime = dtDate,
                TransactionNetWeight = decWgt,
                LocationID = lngLocationID
            };
            
            //Check duplicates
            if (CartonIDs.Contains(cCarton.TransactionID))
            {
                // A duplicate throws before anything is saved, so a repeated scan changes nothing.
                throw new AlertException($"Serial No ({cCarton.TransactionID}) has already be scanned");
            }

            //Is this carton SOLD?
            if (SoldIDs.Contains(cCarton.TransactionID))
            {
                // A carton found again is no longer sold; Commit treats it as present.
                SoldIDs.Remove(cCarton.TransactionID);
            }

            //Insert into local db
            await App.Database.InsertCarton(cCarton);

            //Insert into list
            Cartons.Insert(0, cCarton);
            // Newest carton first; SetLevel updates NewLevel and marks the count as started.
            SetLevel();
        }

        /// <summary>
        /// Returns false when the user declines and throws when the product, or an automatic
        /// location, cannot be found. Otherwise it leaves SelectedProduct set, and SelectedLocation
        /// too when locations are chosen automatically.
        /// </summary>
        private async Task<bool> SetProduct(string strProductCode)
        {
            //Is this the right product?
            //Are we scanning a new product?
            //Lets confirm a change...

            bool blnResult = true;

            // A scan of another product offers to switch; Reset clears the product, the location
            // and the started flag, so the next branch looks up the new product.
            if (SelectedProduct != null && !SelectedProduct.ProductCode.Equals(strProductCode))
            {
                if (await YesNoMessage("Alert", "Product Code (" + strProductCode + ") doesn't match the selected (" + SelectedProduct.ProductCode + "). Do you wish to change?"))
                {
                    Reset();
                }
                else
                {
                    return false;
                }
            }

            if (SelectedProduct is null)
            {              
                // Looked up in the local database; the user must confirm the found product, and
                // declining clears it again.
                SelectedProduct = App.Database.GetProduct(strProductCode, true);

                if (SelectedProduct != null)
                {
                    blnResult = await YesNoMessage("Alert", "Product (" + SelectedProduct.ProductCode + ") selected. Do you wish to continue?");

                    if (!blnResult)
                    {
                        SelectedProduct = null;
                        return false;
                    }
                }
            }

            //No product!
            if (SelectedProduct is null)
            {
                throw new AlertException("Product (" + strProductCode + ") not found!");
            }

            //Set location from product
            if (!AllowSelectLocation)
            {
                if (SelectedLocation is null)
                {
                    // Matches a location description to the product's category description; the
                    // first match wins, and no match leaves the location null.
                    PalletLocation pl = PalletLocations.FirstOrDefault(i => i.PalletLocationDescription == SelectedProduct.ProductCategoryDescription);
                    SelectedLocation = pl;
                }

                //No location
                if (SelectedLocation is null)
                {
                    throw new AlertException("No location available for Product (" + SelectedProduct.ProductCode + ") and Category (" + SelectedProduct.ProductCategoryDescription + ")");
                }
            }

            return blnResult;
        }

        /// <summary>
        /// Start and Commit are enabled together, and only when both selections are present.
        /// </summary>
        private void SetButtons()
        {
            if (!(SelectedLocation is null) && !(SelectedProduct is null))
            {
                //Allow start
                StartCommandCanExecute = true;

                //Allow commit
                CommitCommandCanExecute = true;
            }
            else
            {
                //Don't allow start
                StartCommandCanExecute = false;

                //Don't allow commit
                CommitCommandCanExecute = false;
            }
        }

        /// <summary>
        /// Called after every change to the list; it also sets m_blnStarted, so loading cartons
        /// counts as starting.
        /// </summary>
        private void SetLevel()
        {
            CurrentLevel = m_lstOriginalUnSoldIDs.Count;
            NewLevel = Cartons.Count;

            //Started
            m_blnStarted = true;
        }

        /// <summary>
        /// Clearing both selections also disables Start and Commit through the property setters.
        /// The carton list and SoldIDs stay as they are until the next load.
        /// </summary>
        private void Reset()
        {
            //Reset product
            SelectedProduct = null;

            //Reset location
            SelectedLocation = null;

            //Reset
            m_blnStarted = false;
        }

        /// <summary>
        /// Get all ACTIVE inventories given the product and location selected at this screen.
        /// </summary>
        /// <returns></returns>
        public async Task GetCurrentCartons()
        {
            //get from backend db.
            m_lstOriginalUnSoldIDs = await Transaction.GetAllAvailableIDs(AppSettings.Instance.SQLConnectionString, SelectedProduct.ProductCode, SelectedLocation.PalletLocationID);

            //get SOLD for list
            SoldIDs = new List<long>();
            // Every available backend ID starts out as sold, and each one on screen is then
            // removed; on-screen IDs that the backend does not list are simply not found.
            SoldIDs.AddRange(m_lstOriginalUnSoldIDs);

            foreach (Carton carton in Cartons)
            {
                SoldIDs.Remove(carton.TransactionID);
            }            
        }        

        public override async void Init(object initData)
        {
            // Pallet locations are read from the local database when the page is initialised;
            // SetProduct searches them when locations are chosen automatically.
            base.Init(initData);

            try
            {                
                //Get location
                PalletLocations = App.Database.GetPalletLocations();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }

        public override async void ReverseInit(object returnedData)
        {
            base.ReverseInit(returnedData);

            try
            {                                
                // Only a returned Product is acted on; any other returned data is ignored.
                if (returnedData is Product p)
                {
                    // The result is not checked; Start loads nothing unless both a product and a
                    // location are selected.
                    await SetProduct(p.ProductCode);

                    //Start
                    if (!m_blnStarted)
                    {
                        StartCommand.Execute(null);
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex);
            }
        }
    }
}
