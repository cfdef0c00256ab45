/*
 * Validates freight cartons by barcode against the freight companies the user has selected, and
 * shows the scans recorded for each order. Init loads the company list and may preselect one; a
 * scan then goes from BarcodeScanned through ProcessBarcode to ProcessScanLog, which finds the
 * scan log, checks its ship via, validates it and refreshes the order through GetLineItem. Search
 * also loads an order through GetLineItem, and Clear acts on the entry at ItemIndex, so the Scans
 * list and ItemIndex are the state these paths share. A busy flag, also set by the view's
 * appearing and disappearing, keeps scans from overlapping.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using static Valtatia.PCS.Mobile.Databases.Models.xScanLog;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using FreshMvvm;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Deliveries
{
    /// <summary>
    /// Implements IBarcodeListener so the scanner listener can hand each scan to BarcodeScanned.
    /// </summary>
    public class DeliveryValidationPageModel : BasePageModel, IBarcodeListener
    {
        public DeliveryValidationPageModel()
        {
            ClearCommand = new Command(Clear);
            SearchCommand = new Command<string>(Search);
        }

        /// <summary>
        /// Shows the loading screen before base.Init runs; any failure goes to ManageExceptions,
        /// and ScreenFinished runs in every case.
        /// </summary>
        public async override void Init(object initData)
        {
            await ScreenLoading("Loading...");
            base.Init(initData);

            try
            {
                FreightCompanies = DBSQLFreightCompany.GetFreightCompanies(AppSettings.Instance.SQLSMSConnectionString, true);
                // The freight screen hands on the company chosen there.
                if (initData is FrieghtOrders foFrieght)
                    SelectedFreightCompany.Add(foFrieght.FreightCompanyDescription);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        #region Barcode

        /// <summary>
        /// While true, new scans are dropped, not queued.
        /// </summary>
        private bool m_blnScannerBusy = false;

        /// <summary>
        /// This procedure should be called by the listener to process the barcode
        /// </summary>
        /// <param name="strBarcode">
        /// The barcode scanned
        /// </param>
        /// <param name="strSymbologyName">
        /// The type of barcode scanned
        /// </param>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // A scan that arrives while another is still being processed is ignored. The finally
            // block frees the scanner again even if processing throws.
            if (!m_blnScannerBusy)
            {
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

        #endregion

        #region Properties

        public string SearchText
        {
            get { return m_strSearchText; }
            set
            {
                m_strSearchText = value;
                RaisePropertyChanged("SearchText");
            }
        }

        public ObservableCollection<Scans> Scans
        {
            get { return m_ocScans; }
            set
            {
                m_ocScans = value;
                RaisePropertyChanged("Scans");
            }
        }

        public int ItemIndex
        {
            get { return m_intItemIndex; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        public List<string> FreightCompanies
        {
            get { return m_lstFrieghtCompanies; }
            set
            {
                m_lstFrieghtCompanies = value;
                RaisePropertyChanged("FreightCompanies");
            }
        }

        /// <summary>
        /// Holds any number of selected companies as plain objects; ProcessScanLog compares each
        /// one's upper-cased ToString text with the carton's ship via.
        /// </summary>
        public ObservableCollection<object> SelectedFreightCompany
        {
            get { return m_strSelectedFreightCompany; }
            set
            {
                m_strSelectedFreightCompany = value;
                RaisePropertyChanged("SelectedFreightCompany");
            }
        }

        #endregion

        #region Commands

        public Command SearchCommand { get; }

        async void Search(string strText)
        {
            await ScreenLoading("Loading...");

            try
            {
                // Only a negative result is rejected here; any other value is looked up as an
                // order ID.
                long lngOrderID = Converters.ConvertToLong(strText);
                if (lngOrderID < 0) throw new AlertException("Order ID (" + strText + ") is invalid!");
                // This lookup uses the AppSettings connection string, while Clear and scan
                // processing use MyDeclaration.SQLConnectionString.
                using (SqlConnection scConnectionPCS = new SqlConnection(AppSettings.Instance.SQLConnectionString))
                {
                    await scConnectionPCS.OpenAsync();
                    await GetLineItem(scConnectionPCS, lngOrderID);
                    // The search box is cleared only after the order loads, so a failed search
                    // leaves the text in place for the user to correct.
                    SearchText = string.Empty;
                    scConnectionPCS.Close();
                }
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "", false);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command ClearCommand { get; }

        async void Clear()
        {
            // Nothing happens unless the user answers Yes.
            if (await Alert("Alert", "Are you sure you wish to clear the scans?", "Yes", "No"))
            {
                using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
                {
                    try
                    {
                        await ScreenLoading("Loading...");
                        scConnection.Open();

                        // Catches an index that is out of range, such as the initial -1, or 0
                        // while Scans is still empty.
                        if (ItemIndex < 0 || ItemIndex >= Scans.Count)
                            throw new AlertException("Freight carton could not be found!");

                        await Scans[ItemIndex].Clear(scConnection);
                    }
                    catch (Exception e)
                    {
                        await ManageExceptions(e, "An error has occured!");
                    }
                    finally
                    {
                        scConnection.Close();
                        ScreenFinished();
                    }
                }
            }
        }

        #endregion

        #region Methods

        private string m_strSearchText = string.Empty;
        private ObservableCollection<Databases.Models.xScanLog.Scans> m_ocScans = new ObservableCollection<Scans>();
        private int m_intItemIndex = -1;
        private List<string> m_lstFrieghtCompanies = new List<string>();
        private ObservableCollection<object> m_strSelectedFreightCompany = new ObservableCollection<object>();

        private async Task ProcessBarcode(string strBarcode, string strSymbol)
        {
            await ScreenLoading("Loading...");

            try
            {
                // At least one company must be selected before any parsing, since the ship via
                // check in ProcessScanLog compares against this list.
                if (SelectedFreightCompany.Count == 0)
                    throw new AlertException("Please select a Freight Company!");

                // An empty barcode gets the same message as one the parser rejects.
                if (strBarcode.Length > 0)
                {
                    ScanLogParser slParser = new ScanLogParser(strBarcode);

                    if (slParser.IsValid)
                        await ProcessScanLog(slParser);
                    else
                        throw new AlertException("Invalid Barcode format!");
                }
                else
                    throw new AlertException("Invalid Barcode format!");
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured!");
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Errors inside the try go to ManageExceptions here; only a failure to open the connection
        /// reaches the catch in ProcessBarcode.
        /// </summary>
        private async Task ProcessScanLog(ScanLogParser slpParser)
        {
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    // Upper-cased copies make the ship via match case-insensitive; for example, a
                    // selected "abc" matches a carton whose ship via is "ABC".
                    List<string> lstShipVias = new List<string>();
                    string strShipVia = string.Empty;
                    foreach (var strShipVIa in SelectedFreightCompany)
                    {
                        lstShipVias.Add(strShipVIa.ToString().ToUpper());
                    }

                    xScanLog slLog;
                    // A barcode that carries a scan log ID is looked up by that ID; otherwise the
                    // log is found from its order ID, date, machine name and type.
                    if (slpParser.HasScanLogID)
                        slLog = await xScanLog.GetScanLog(scConnection,slpParser.ScanLogID);
                    else
                        slLog = await xScanLog.GetScanLog(scConnection, slpParser.OrderID, slpParser.ScanLogDate, slpParser.MachineName, 
                            slpParser.Type);

                    if (slLog == null) throw new AlertException("Freight carton could not be found!");
                    
                    //IF shipping Via is not the selected ship via then show the error
                    strShipVia = await slLog.GetShipVia(scConnection);
                    if (!lstShipVias.Contains(strShipVia.ToUpper()))
                        throw new AlertException("Ship Via (" + strShipVia + ") does not match the selected Ship Via's\n\n"+string.Join("\n", lstShipVias));

                    // An already validated carton still refreshes its order in the list before the
                    // alert, so the user sees its current state.
                    if (slLog.IsValidated())
                    {
                        await GetLineItem(scConnection, slLog.OrderID);
                        throw new AlertException("Barcode already validated!");
                    }

                    // EmitSuccess is reached only after both the validation and the refresh
                    // succeed.
                    await slLog.Validate(scConnection);
                    await GetLineItem(scConnection, slLog.OrderID);
                    EmitSuccess();
                }
                catch (Exception e)
                {
                    await ManageExceptions(e, "An error has occured!");
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }
        
        /// <summary>
        /// Takes a connection that is already open and leaves closing it to the caller. An order
        /// not yet listed is loaded and added, and a listed one is reloaded in place.
        /// </summary>
        public async Task GetLineItem(SqlConnection scConnection, long lngOrderID)
        {
            // intIndex becomes -1 when the order is not in the list yet, because IndexOf of a
            // null result finds nothing.
            int intIndex = Scans.IndexOf(Scans.FirstOrDefault(s => s.OrderID == lngOrderID));

            // For example, if order 42 is not in the list, a new Scans object is loaded and
            // inserted at position 0, ahead of all earlier orders.
            if (intIndex < 0)
            {
                Scans sScans = new Scans();

                await sScans.Get(scConnection, lngOrderID);

                // The order is checked for data before the insert, so an unknown order ID never
                // adds an empty entry to the list.
                if (!sScans.HasData) throw new AlertException($"Order ID ({lngOrderID}) not found in records!");
                // New orders go to the top of the list and ItemIndex is set to -1, so Clear will
                // refuse to act until an existing order is selected.
                Scans.Insert(0, sScans);
                ItemIndex = -1;
            }
            else
            {
                // Reloading in place keeps the entry's position and leaves ItemIndex unchanged.
                await Scans[intIndex].Get(scConnection, lngOrderID);
            }
        }

        #endregion

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Frees the scanner each time the page shows, so scans work again after the page has
            // been hidden.
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Marks the scanner busy while the page is hidden, so BarcodeScanned ignores scans
            // meant for another page.
            m_blnScannerBusy = true;
        }
    }
}
