/*
 * Drives the carcass delivery page. An operator creates or picks a delivery header (customer,
 * truck rego, note, date) and then adds carcass items to it, either by scanning a barcode or by
 * keying a kill number with a scale or typed weight. Scans enter through BarcodeScanned, which
 * blocks overlapping scans and passes the data to ProcessBarcodeData. That method parses the kill
 * number and optional side, checks the kill's weight totals on one shared SQL connection, saves
 * the header and inserts the item through AddDeliveryItem. The scale path runs GetWeight or
 * AddKill, optionally the manual tare popup, then InsertKill, which subtracts the tare and uses
 * the same insert; both paths pass the weight through the bound Weight property and reload the
 * item list afterwards. Init must run first to load the barcode format, the scan-path switch, the
 * pick lists, customers and the day's deliveries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Databases.Models;
using static Valtatia.PCS.Mobile.Databases.SQLServer.DBSQLGeneral;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using WebService = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Interfaces;

namespace Valtatia.PCS.Mobile.ViewModels
{
    /// <summary>
    /// Implements IBarcodeListener, whose BarcodeScanned method receives raw scanner text; every
    /// property below raises its change notice by name through RaisePropertyChanged so the bound
    /// page updates.
    /// </summary>
    public class CarcassDeliveryPageModel : BasePageModel, IBarcodeListener
    {
        public Command DeleteDeliveryCommand { get; }
        public Command DeleteDeliveryItemCommand { get; }

        /// <summary>
        /// Barcode template read from config in Init. A lone "*" means free-form: short codes keep
        /// their digits and long ones are read as EAN-128. Any other value is positional, with the
        /// first S marking the side letter and the first run of * marking the kill number digits.
        /// </summary>
        private string m_strBarcodeFormat = "*";
        /// <summary>
        /// Chooses the scan path in ProcessBarcodeData: true saves a delivery item straight from
        /// the scan, false only fills KillNumber for the scale path. It stays true when the config
        /// key is absent.
        /// </summary>
        private bool m_blnEnableLoadOutWeightLostPercentage = true;
        /// <summary>
        /// Set while a scan is being handled and while the page is hidden; BarcodeScanned ignores
        /// any scan that arrives while it is true.
        /// </summary>
        private bool m_blnScannerBusy;
        private bool m_blnIsPopup = false;
        private bool m_blnIsView = true;
        private bool m_blnIsUpdate = false;
        private bool m_blnIsManualTare = false;
        /// <summary>
        /// Text from the manual tare popup; SetManualTare converts it and accepts only a value
        /// above zero.
        /// </summary>
        private string m_strManualTare = "";
        /// <summary>
        /// Also holds state for NewDelivery: "New" means the next press inserts a delivery,
        /// "Finish" means one is open and the next press only switches the label back.
        /// </summary>
        private string m_strNewDeliveryLabel = "New";
        private string m_strDeliveryItemsPrompt = "";
        private int m_intPopupHeight = 500;
        private string m_strPopupTitle = "Delivery Add";
        private string m_strProgressStatus = "";
        private Picker m_pckSelectedPicker;
        private bool m_blnIsProgressFinished = false;
        private double m_dblProgressProcess = 0;
        private Delivery m_objSelectedDelivery;
        private DeliveryItems m_objSelectedDeliveryItem;
        private ObservableRangeCollection<Delivery> m_lstCarcassDeliveryList = new ObservableRangeCollection<Delivery>();
        private ObservableRangeCollection<DeliveryItems> m_lstCarcassDeliveryItemList = new ObservableRangeCollection<DeliveryItems>();
        private List<string> m_lstSizeList = new List<string>();
        private string m_strSelectedSize = null;
        private string m_strDeliveryID = "";
        /// <summary>
        /// The Update* fields are a separate edit copy of a delivery for the update popup, so
        /// editing there leaves the header values in the scan form untouched.
        /// </summary>
        private string m_strUpdateDeliveryID = "";
        /// <summary>
        /// Date that RefreshDeliveries filters on; it starts as the time the page model was built.
        /// </summary>
        private DateTime m_dteSearchDeliveryDate = DateTime.Now;
        private DateTime m_dteDeliveryDate = DateTime.Now;
        private DateTime m_dteUpdateDeliveryDate = DateTime.Now;
        private string m_strTruckRego = "";
        private string m_strUpdateTruckRego = "";
        private string m_strNote = "";
        private string m_strUpdateNote = "";
        private string m_strSearchCust = "";
        private List<Customer> m_lstCustomerList = new List<Customer>();
        private Customer m_objSelectedCustomer = null;
        private Customer m_objUpdateSelectedCustomer = null;
        private bool m_blnIsFastScan = false;
        private string m_strKillNumber = "";
        private List<string> m_lstSideList = new List<string>();
        private string m_strSelectedSide = "";
        /// <summary>
        /// Kept as text because it is bound to the page. Both insert paths write the final weight
        /// here first, and AddDeliveryItem reads it back with ConvertToDecimal.
        /// </summary>
        private string m_strWeight = "";
        private string m_strDeliveryItemPrompt = "";
        private List<TareWeight> m_lstTareList = new List<TareWeight>();
        private TareWeight m_objSelectedTare = null;
        private int m_intDeliveryCount = 0;

        public CarcassDeliveryPageModel()
        {
            // Binds the item delete action, which works on whatever SelectedDeliveryItem holds
            // when the command runs.
            DeleteDeliveryItemCommand = new Command(DeleteDeliveryItem);
        }

        /// <summary>
        /// Scanner callback. A scan that arrives while the busy flag is set returns without effect,
        /// and the finally block clears the flag even when processing throws, so one failed scan
        /// does not block later ones.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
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

        #region " Properties "
        public bool IsPopup
        {
            get { return m_blnIsPopup; }
            set
            {
                m_blnIsPopup = value;
                RaisePropertyChanged("IsPopup");
            }
        }

        /// <summary>
        /// Hides the inherited IsView with this page's own field; ShowPopup sets it true only for
        /// the search popup, index 0.
        /// </summary>
        public new bool IsView
        {
            get { return m_blnIsView; }
            set
            {
                m_blnIsView = value;
                RaisePropertyChanged("IsView");
            }
        }

        public bool IsUpdate
        {
            get { return m_blnIsUpdate; }
            set
            {
                m_blnIsUpdate = value;
                RaisePropertyChanged("IsUpdate");
            }
        }

        public bool IsManualTare
        {
            get { return m_blnIsManualTare; }
            set
            {
                m_blnIsManualTare = value;
                RaisePropertyChanged("IsManualTare");
            }
        }

        public string ManualTare
        {
            get { return m_strManualTare; }
            set
            {
                m_strManualTare = value;
                RaisePropertyChanged("ManualTare");
            }
        }

        public string NewDeliveryLabel
        {
            get { return m_strNewDeliveryLabel; }
            set
            {
                m_strNewDeliveryLabel = value;
                RaisePropertyChanged("NewDeliveryLabel");
            }
        }

        public string DeliveryItemsPrompt
        {
            get { return m_strDeliveryItemsPrompt; }
            set
            {
                m_strDeliveryItemsPrompt = value;
                RaisePropertyChanged("DeliveryItemsPrompt");
            }
        }

        public int PopupHeight
        {
            get { return m_intPopupHeight; }
            set
            {
                m_intPopupHeight = value;
                RaisePropertyChanged("PopupHeight");
            }
        }

        public string PopupTitle
        {
            get { return m_strPopupTitle; }
            set
            {
                m_strPopupTitle = value;
                RaisePropertyChanged("PopupTitle");
            }
        }

        public Picker SelectedPicker
        {
            get { return m_pckSelectedPicker; }
            set
            {
                m_pckSelectedPicker = value;
                RaisePropertyChanged("SelectedPicker");
            }
        }

        public string ProgressStatus
        {
            get { return m_strProgressStatus; }
            set
            {
                m_strProgressStatus = value;
                RaisePropertyChanged("ProgressStatus");
            }
        }

        public bool ProgressFinished
        {
            get { return m_blnIsProgressFinished; }
            set
            {
                m_blnIsProgressFinished = value;
                RaisePropertyChanged("ProgressFinished");
            }
        }

        public double ProgressProcess
        {
            get { return m_dblProgressProcess; }
            set
            {
                m_dblProgressProcess = value;
                RaisePropertyChanged("ProgressProcess");
            }
        }

        public Delivery SelectedDelivery
        {
            set
            {
                m_objSelectedDelivery = value;
                RaisePropertyChanged("SelectedDelivery");
            }
            get
            {
                return m_objSelectedDelivery;
            }
        }

        public DeliveryItems SelectedDeliveryItem
        {
            get { return m_objSelectedDeliveryItem; }
            set
            {
                m_objSelectedDeliveryItem = value;
                RaisePropertyChanged("SelectedDeliveryItem");
            }
        }

        public ObservableRangeCollection<Delivery> CarcassDeliveryList
        {
            get { return m_lstCarcassDeliveryList; }
            set
            {
                m_lstCarcassDeliveryList = value;
                RaisePropertyChanged("CarcassDeliveryList");
            }
        }

        public ObservableRangeCollection<DeliveryItems> CarcassDeliveryItemList
        {
            get { return m_lstCarcassDeliveryItemList; }
            set
            {
                m_lstCarcassDeliveryItemList = value;
                RaisePropertyChanged("CarcassDeliveryItemList");
            }
        }

        public List<string> SizeList
        {
            get { return m_lstSizeList; }
            set
            {
                m_lstSizeList = value;
                RaisePropertyChanged("SizeList");
            }
        }

        public string SelectedSize
        {
            set
            {
                m_strSelectedSize = value;
                RaisePropertyChanged("SelectedSize");
            }
            get
            {
                return m_strSelectedSize;
            }
        }

        public string DeliveryID
        {
            get { return m_strDeliveryID; }
            set
            {
                m_strDeliveryID = value;
                RaisePropertyChanged("DeliveryID");
            }
        }

        public string UpdateDeliveryID
        {
            get { return m_strUpdateDeliveryID; }
            set
            {
                m_strUpdateDeliveryID = value;
                RaisePropertyChanged("UpdateDeliveryID");
            }
        }

        public DateTime SearchDeliveryDate
        {
            get { return m_dteSearchDeliveryDate; }
            set
            {
                m_dteSearchDeliveryDate = value;
                RaisePropertyChanged("SearchDeliveryDate");
            }
        }

        public DateTime DeliveryDate
        {
            get { return m_dteDeliveryDate; }
            set
            {
                m_dteDeliveryDate = value;
                RaisePropertyChanged("DeliveryDate");
            }
        }

        public DateTime UpdateDeliveryDate
        {
            get { return m_dteUpdateDeliveryDate; }
            set
            {
                m_dteUpdateDeliveryDate = value;
                RaisePropertyChanged("UpdateDeliveryDate");
            }
        }

        public string TruckRego
        {
            get { return m_strTruckRego; }
            set
            {
                m_strTruckRego = value;
                RaisePropertyChanged("TruckRego");
            }
        }

        public string UpdateTruckRego
        {
            get { return m_strUpdateTruckRego; }
            set
            {
                m_strUpdateTruckRego = value;
                RaisePropertyChanged("UpdateTruckRego");
            }
        }

        public string Note
        {
            get { return m_strNote; }
            set
            {
                m_strNote = value;
                RaisePropertyChanged("Note");
            }
        }

        public string UpdateNote
        {
            get { return m_strUpdateNote; }
            set
            {
                m_strUpdateNote = value;
                RaisePropertyChanged("UpdateNote");
            }
        }

        public string SearchCust
        {
            get { return m_strSearchCust; }
            set
            {
                m_strSearchCust = value;
                RaisePropertyChanged("SearchCust");
            }
        }

        public List<Customer> CustomerList
        {
            get { return m_lstCustomerList; }
            set
            {
                m_lstCustomerList = value;
                RaisePropertyChanged("CustomerList");
            }
        }

        public Customer SelectedCustomer
        {
            set
            {
                m_objSelectedCustomer = value;
                RaisePropertyChanged("SelectedCustomer");
            }
            get
            {
                return m_objSelectedCustomer;
            }
        }

        public Customer UpdateSelectedCustomer
        {
            set
            {
                m_objUpdateSelectedCustomer = value;
                RaisePropertyChanged("UpdateSelectedCustomer");
            }
            get
            {
                return m_objUpdateSelectedCustomer;
            }
        }

        public bool IsFastScan
        {
            get { return m_blnIsFastScan; }
            set
            {
                m_blnIsFastScan = value;
                RaisePropertyChanged("IsFastScan");
            }
        }

        public string KillNumber
        {
            get { return m_strKillNumber; }
            set
            {
                m_strKillNumber = value;
                RaisePropertyChanged("KillNumber");
            }
        }

        public List<string> SideList
        {
            get { return m_lstSideList; }
            set
            {
                m_lstSideList = value;
                RaisePropertyChanged("SideList");
            }
        }

        public string SelectedSide
        {
            set
            {
                m_strSelectedSide = value;
                RaisePropertyChanged("SelectedSide");
            }
            get
            {
                // Reads null as empty, so side values passed to the database and compared in the
                // scan code come back as "" rather than null.
                if (m_strSelectedSide == null)
                    return "";
                else
                    return m_strSelectedSide;
            }
        }

        public string Weight
        {
            get { return m_strWeight; }
            set
            {
                m_strWeight = value;
                RaisePropertyChanged("Weight");
            }
        }

        public string DeliveryItemPrompt
        {
            get { return m_strDeliveryItemPrompt; }
            set
            {
                m_strDeliveryItemPrompt = value;
                RaisePropertyChanged("DeliveryItemPrompt");
            }
        }

        public List<TareWeight> TareList
        {
            get { return m_lstTareList; }
            set
            {
                m_lstTareList = value;
                RaisePropertyChanged("TareList");
            }
        }

        public TareWeight SelectedTare
        {
            set
            {
                m_objSelectedTare = value;
                RaisePropertyChanged("SelectedTare");
            }
            get
            {
                return m_objSelectedTare;
            }
        }

        /// <summary>
        /// Kept in step with CarcassDeliveryItemList by both RefreshDeliveryItems overloads.
        /// </summary>
        public int DeliveryCount
        {
            set
            {
                m_intDeliveryCount = value;
                RaisePropertyChanged("DeliveryCount");
            }
            get
            {
                return m_intDeliveryCount;
            }
        }

        #endregion

        /// <summary>
        /// Processes the barcode.
        /// </summary>
        /// <returns>The barcode.</returns>
        /// <param name="strBarcode">String barcode.</param>
        /// <param name="strSymbolName">String symbol name.</param>
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                // The loading overlay is shown before parsing starts, and the finally block below
                // removes it even when an error is reported.
                await ScreenLoading("Please wait");
                ProcessBarcodeData(strBarcode);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        private async void ProcessBarcodeRead(string strData)
        {
            try
            {
                String strTemp = "";
                String strSide = "";
                int i = 0;
                int j = 0;
                long lngKillNumber = -1;

                if (SelectedSide == null)
                    SelectedSide = "";

                if (m_strBarcodeFormat != "*")
                {
                    //If Left and Right are present in barcode format, parse side
                    j = m_strBarcodeFormat.ToUpper().IndexOf("S");
                    if (j > -1 && j < strData.Trim().Length)
                        strSide = Mid(strData.ToUpper(), j, 1);

                    //Parse KillID
                    j = m_strBarcodeFormat.ToUpper().IndexOf("*");
                    strTemp = Mid(m_strBarcodeFormat.ToUpper(), j);

                    for (int k = 0; k < strTemp.Length; k++)
                    {
                        if (strTemp[k] != '*')
                            break;
                        else
                            i = i + 1;
                    }

                    strTemp = Mid(strData.ToUpper(), j, i);
                }
                else
                {
                    if (strData.Length < 15)
                        strTemp = Regex.Replace(strData, "[^0-9]", "");
                    else
                    {
                        var ean = BarcodeHelper.GetEAN128(strData);
                        if (ean != null && ean.HasSerialNo)
                            strTemp = ean.SerialNo;
                    }
                }

                strTemp = strTemp.Trim();
                lngKillNumber = Converters.ConvertToLong(strTemp);
                if (lngKillNumber > -1)
                {
                    if (DBSQLKill.CheckKill(MyDeclaration.SQLConnectionString, lngKillNumber))
                    {
                        decimal decKillWeight = DBSQLKill.GetCarcassWeight(MyDeclaration.SQLConnectionString, lngKillNumber, "");
                        decimal decDeliveryWeight = DBSQLDeliveryItem.GetDeliveryWeightByKill(MyDeclaration.SQLConnectionString, lngKillNumber);

                        if(decDeliveryWeight >= decKillWeight)
                        {
                            await Alert("Alert", "Delivery weight is greater than kill weight!", "OK");
                        }

                        if (m_blnEnableLoadOutWeightLostPercentage)
                        {
                            String strMessage = FormCheck();
                            if (strMessage == "")
                            {
                                if (String.IsNullOrWhiteSpace(strSide))
                                    strSide = SelectedSide;
                                else if (strSide.ToUpper() == "L")
                                    SelectedSide = "LEFT";
                                else if (strSide.ToUpper() == "R")
                                    SelectedSide = "RIGHT";
                                else
                                    SelectedSide = "";

                                long lngDeliveryID = Converters.ConvertToLong(DeliveryID);
                                //Update Delivery
                                DBSQLDelivery.UpdateDelivery(MyDeclaration.SQLConnectionString, lngDeliveryID, TruckRego, AppSettings.Instance.Operator.OperatorCode, SelectedCustomer.CustomerID, Note, DeliveryDate);

                                decimal decWeight = DBSQLKill.GetCarcassWeight(MyDeclaration.SQLConnectionString, lngKillNumber, SelectedSide);
                                Weight = decWeight.ToString();

                                if (decWeight > 0)
                                {
                                    AddDeliveryItem(strTemp);
                                }
                                else
                                    throw new Exceptions.AlertException("Kill weight is zero!");
                            }
                            else
                            {
                                await Error("Error", strMessage, "OK");
                                return;
                            }
                        }
                        else
                        {
                            KillNumber = strTemp;
                            String strMessage = FormCheck();
                            if (strMessage != "")
                            {
                                await Error("Error", strMessage, "OK");
                                return;
                            }
                        }
                    }
                    else
                    {
                        throw new Exceptions.AlertException("Invalid kill number (" + strTemp + ") not found!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        private async void ProcessBarcodeData(string strData)
        {
            // One connection is opened here and passed to every database call for this scan: the
            // kill check, the weight totals, the header update and the item insert and reload. It
            // is closed in finally and disposed by the using block.
            using (WebService.SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                scConnection.Open();

                try
                {
                    // strTemp ends up holding the kill number text; strSide gets a side letter
                    // only when the template contains an S.
                    String strTemp = "";
                    String strSide = "";
                    int i = 0;
                    int j = 0;
                    long lngKillNumber = -1;

                    if (SelectedSide == null)
                        SelectedSide = "";

                    // Positional template. Example: format "XS*****X" with scan "AL12345Z" (both
                    // trimmed by Mid) puts S at 1, giving side "L", and starts a five-star run at
                    // 2, giving kill text "12345".
                    if (m_strBarcodeFormat != "*")
                    {
                        //If Left and Right are present in barcode format, parse side
                        j = m_strBarcodeFormat.ToUpper().IndexOf("S");
                        // The side position is used only when it falls inside the trimmed scan.
                        if (j > -1 && j < strData.Trim().Length)
                            strSide = Mid(strData.ToUpper(), j, 1);

                        //Parse KillID
                        j = m_strBarcodeFormat.ToUpper().IndexOf("*");
                        strTemp = Mid(m_strBarcodeFormat.ToUpper(), j);

                        // Counts only the stars that follow the first one without a break; stars
                        // after any other character are not part of the kill number.
                        for (int k = 0; k < strTemp.Length; k++)
                        {
                            if (strTemp[k] != '*')
                                break;
                            else
                                i = i + 1;
                        }

                        strTemp = Mid(strData.ToUpper(), j, i);
                    }
                    else
                    {
                        // Free-form mode. A scan under 15 characters keeps only its digits, so
                        // "K-00123" becomes "00123". Longer scans are read as EAN-128, and only
                        // the serial number is used; without one strTemp stays empty.
                        if (strData.Length < 15)
                            strTemp = Regex.Replace(strData, "[^0-9]", "");
                        else
                        {
                            var ean = BarcodeHelper.GetEAN128(strData);
                            if (ean != null && ean.HasSerialNo)
                                strTemp = ean.SerialNo;
                        }
                    }

                    strTemp = strTemp.Trim();
                    lngKillNumber = Converters.ConvertToLong(strTemp);
                    // A negative result from ConvertToLong ends the scan with no message and no
                    // database write.
                    if (lngKillNumber > -1)
                    {
                        // An unknown kill is raised as an AlertException so ManageExceptions shows
                        // its text.
                        if (DBSQLKill.CheckKill(scConnection, lngKillNumber))
                        {
                            decimal decKillWeight = 0;
                            decimal decBatchWeight = 0;
                            decimal decDeliveryWeight = 0;
                            decimal decBatchPlusDelAmnt = 0;
                            decimal decHalfBody = 0;

                            // One query returns the three totals by key; a missing key would throw
                            // KeyNotFoundException into the catch. Example: kill 300, batch 100,
                            // delivery 120 gives a half body of 150 and a batch-plus-delivery
                            // total of 220.
                            Dictionary<string, decimal> masses = DBSQLGeneral.GetKillDeliveryBatchWeight(scConnection, lngKillNumber);                            
                            decKillWeight = masses["KillWeight"];                            
                            decHalfBody = decKillWeight / 2;
                            decBatchWeight = masses["BatchDetailsWeight"];
                            decDeliveryWeight = masses["DeliveryWeight"];
                            decBatchPlusDelAmnt = decBatchWeight + decDeliveryWeight;

                            // Stops the scan once deliveries alone reach the kill weight; in the
                            // example 120 is below 300, so processing goes on.
                            if (decDeliveryWeight >= decKillWeight)
                            {
                                await Alert("Alert", "Delivery weight is greater than kill weight!", "OK");
                                return;
                            }

                            if (m_blnEnableLoadOutWeightLostPercentage)
                            {
                                String strMessage = FormCheck();
                                if (strMessage == "")
                                {
                                    // A side letter in the barcode overrides the picked side: L
                                    // and R become LEFT and RIGHT, and any other letter clears it.
                                    // With no letter, the picked SelectedSide is kept.
                                    if (String.IsNullOrWhiteSpace(strSide))
                                        strSide = SelectedSide;
                                    else if (strSide.ToUpper() == "L")
                                        SelectedSide = "LEFT";
                                    else if (strSide.ToUpper() == "R")
                                        SelectedSide = "RIGHT";
                                    else
                                        SelectedSide = "";

                                    // The header is saved from the current form values on every
                                    // valid scan. This happens before the fully-scanned check
                                    // below, so the write takes place even when the item is then
                                    // refused.
                                    long lngDeliveryID = Converters.ConvertToLong(DeliveryID);
                                    //Update Delivery
                                    DBSQLDelivery.UpdateDelivery(scConnection, lngDeliveryID, TruckRego, AppSettings.Instance.Operator.OperatorCode, SelectedCustomer.CustomerID, Note, DeliveryDate);

                                    decimal decWeight = 0;
                                    // Batch plus delivery totals at or above the kill weight mean
                                    // nothing is left to send; in the example 220 is below 300, so
                                    // the item is allowed.
                                    if (decBatchPlusDelAmnt >= decKillWeight)
                                    {
                                        throw new Exceptions.AlertException("The Body (" + strTemp + ") has already been fully scanned!");
                                    }

                                    // A half body takes half the kill weight (150 in the example).
                                    // Every other size asks the database for the carcass weight of
                                    // the chosen side.
                                    if (SelectedSize == "HALF BODY")
                                        decWeight = decHalfBody;
                                    else
                                        decWeight = DBSQLKill.GetCarcassWeight(scConnection, lngKillNumber, SelectedSide);
                                    // Weight must be set before AddDeliveryItem runs, because that
                                    // method reads the value back from this property.
                                    Weight = decWeight.ToString();

                                    if (decWeight > 0)
                                    {
                                        // The same open connection is used again for the insert
                                        // and the list reload.
                                        AddDeliveryItem(scConnection, strTemp);
                                        EmitSuccess();
                                    }
                                    else
                                        throw new Exceptions.AlertException("Kill weight is zero!");
                                }
                                else
                                {
                                    await Error("Error", strMessage, "OK");
                                    return;
                                }
                            }
                            else
                            {

                                // With the switch off, a scan only fills KillNumber; the item is
                                // saved later by InsertKill with a scale or typed weight.
                                // FormCheck here only reports missing header fields.
                                KillNumber = strTemp;
                                String strMessage = FormCheck();
                                if (strMessage != "")
                                {
                                    await Error("Error", strMessage, "OK");
                                    return;
                                }

                            }
                        }
                        else
                        {
                            throw new Exceptions.AlertException("Invalid kill number (" + strTemp + ") not found!");
                        }
                    }
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured!", true);
                }
                finally
                {
                    // Closed here for both success and error paths; the surrounding using also
                    // disposes it.
                    scConnection.Close();
                }
            }            
        }

        /// <summary>
        /// Mid method for compability with other platforms string.substr and string.slice
        /// </summary>
        /// <returns>Resulted substring from given string</returns>
        /// <param name="strData">String data.</param>
        /// <param name="intStart">Int start.</param>
        /// <param name="intLength">Int length.</param>
        private String Mid(String strData, int intStart, int intLength)
        {
            // Both overloads trim the input first, so start and length count from the first
            // non-space character. Substring throws ArgumentOutOfRangeException when the range
            // goes past the trimmed text or the start is negative.
            return strData.Trim().Substring(intStart, intLength);
        }

        private String Mid(String strData, int intStart)
        {
            return strData.Trim().Substring(intStart);
        }

        private async void DeleteDelivery()
        {
            await ScreenLoading("Loading...");
            try
            {
                Boolean blnResult = await Alert("Alert", "Are you sure you want to remove?", "Yes", "No");
                if (blnResult)
                {
                    Delivery objDelivery = SelectedDelivery;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Asks for confirmation, deletes SelectedDeliveryItem by its ID, then reloads the current
        /// delivery's items and count. With no item selected, answering Yes does nothing.
        /// </summary>
        private async void DeleteDeliveryItem()
        {

            await ScreenLoading("Loading...");
            try
            {
                Boolean blnResult = await Alert("Alert", "Are you sure you want to remove?", "Yes", "No");
                if (blnResult)
                {
                    if (this.SelectedDeliveryItem != null)
                    {
                        DBSQLDeliveryItem.DeleteDeliveryItem(MyDeclaration.SQLConnectionString, this.SelectedDeliveryItem.ID);
                        RefreshDeliveryItems();
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Returns an empty string when the header fields and size are filled in, otherwise one
        /// line per missing field. Callers treat any non-empty result as the error text to show, so
        /// a missing truck rego and customer produce two lines in one message.
        /// </summary>
        public String FormCheck()
        {
            String strAlert = "";
            if (String.IsNullOrWhiteSpace(this.DeliveryID))
                strAlert += "Delivery ID empty \n";
            if (String.IsNullOrWhiteSpace(this.TruckRego))
                strAlert += "Truck Rego empty \n";
            if (this.SelectedCustomer == null)
                strAlert += "Customer not selected \n";
            if (String.IsNullOrWhiteSpace(this.SelectedSize))
                strAlert += "Size not selected";

            return strAlert;
        }

        /// <summary>
        /// Runs the same checks as FormCheck plus one more: the kill number must convert to zero or
        /// more. InsertKill uses this check because its kill number is typed rather than parsed
        /// from a scan.
        /// </summary>
        public String FormCheckWithKillNumber()
        {
            String strAlert = "";
            if (String.IsNullOrWhiteSpace(DeliveryID))
                strAlert += "Delivery ID empty \n";
            if (String.IsNullOrWhiteSpace(TruckRego))
                strAlert += "Truck Rego empty \n";
            if (Converters.ConvertToLong(KillNumber) < 0)
                strAlert += "Kill Number is empty or non numeric \n";
            if (SelectedCustomer == null)
                strAlert += "Customer not selected \n";
            if (String.IsNullOrWhiteSpace(SelectedSize))
                strAlert += "Size not selected";

            return strAlert;
        }

        public void RefreshDeliveries()
        {
            // Replaces the whole collection rather than editing it, so the setter raises
            // CarcassDeliveryList for the bound view. Only deliveries for SearchDeliveryDate are
            // loaded.
            CarcassDeliveryList = new ObservableRangeCollection<Delivery>(DBSQLDelivery.GetDeliveriesByDate(MyDeclaration.SQLConnectionString, SearchDeliveryDate));
        }

        /// <summary>
        /// Wraps RefreshDeliveries with the loading overlay and reports database errors instead of
        /// letting them escape the page action.
        /// </summary>
        public async void GetDeliveries()
        {
            await ScreenLoading("Loading...");
            try
            {
                RefreshDeliveries();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public void RefreshDeliveryItems()
        {
            // Reloads the items of the delivery in DeliveryID and sets DeliveryCount from the new
            // list; this overload goes through the connection string.
            long lngDeliveryID = Converters.ConvertToLong(DeliveryID);
            CarcassDeliveryItemList = new ObservableRangeCollection<DeliveryItems>(DBSQLDeliveryItem.GetDeliveryItems(MyDeclaration.SQLConnectionString, lngDeliveryID));
            DeliveryCount = CarcassDeliveryItemList.Count;
        }

        public void RefreshDeliveryItems(SqlConnection scConnection)
        {
            // Performs the same reload on the caller's open connection, so the scan and scale
            // paths do not open a second one.
            long lngDeliveryID = Converters.ConvertToLong(DeliveryID);
            CarcassDeliveryItemList = new ObservableRangeCollection<DeliveryItems>(DBSQLDeliveryItem.GetDeliveryItems(scConnection, lngDeliveryID));
            DeliveryCount = CarcassDeliveryItemList.Count;
        }

        /// <summary>
        /// Makes SelectedDelivery the open delivery. It copies the header into the form, finds the
        /// customer in CustomerList by ID (null when not found, which FormCheck then reports),
        /// loads the items and closes the popup.
        /// </summary>
        public async void SelectDelivery()
        {
            await ScreenLoading("Loading...");
            try
            {
                if (SelectedDelivery != null)
                {
                    DeliveryID = SelectedDelivery.DeliveryID.ToString();
                    SelectedCustomer = CustomerList.FirstOrDefault(i => i.CustomerID == SelectedDelivery.CustomerID);
                    TruckRego = SelectedDelivery.DeliveryTruckRegNo;
                    Note = SelectedDelivery.DeliveryNote;
                    DeliveryDate = SelectedDelivery.DeliveryDespatchDate;
                    RefreshDeliveryItems();
                    IsPopup = false;
                }
                else
                    await Alert("Alert", "No Delivery Selected!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Inserts one item for the current delivery through the connection string. Sizes are coded
        /// 1 to 6 in SizeList order, and a size not in the list, or null, keeps code 1. KillNumber
        /// and Weight are cleared in finally whether or not the insert worked.
        /// </summary>
        public async void AddDeliveryItem(string strKillNumber)
        {
            try
            {
                int intDeliveryQty = 1;
                switch (SelectedSize)
                {
                    case "FULL BODY":
                        intDeliveryQty = 1;
                        break;
                    case "HALF BODY":
                        intDeliveryQty = 2;
                        break;
                    case "FORE QUARTER":
                        intDeliveryQty = 3;
                        break;
                    case "HIND QUARTER":
                        intDeliveryQty = 4;
                        break;
                    case "RFQR+LFQR":
                        intDeliveryQty = 5;
                        break;
                    case "RHQR+LHQR":
                        intDeliveryQty = 6;
                        break;
                    default:
                        break;
                }

                // The Weight text is converted here, so it must already hold the final carcass or
                // net weight.
                DeliveryItems insertItem = new DeliveryItems()
                {
                    DeliveryID = Converters.ConvertToLong(DeliveryID),
                    KillNumber = Converters.ConvertToLong(strKillNumber),
                    ProductDeliveryQty = intDeliveryQty,
                    DeliveryWeight = Converters.ConvertToDecimal(Weight),
                    Side = SelectedSide
                };

                DBSQLDeliveryItem.InsertDeliveryItem(MyDeclaration.SQLConnectionString, insertItem);
                RefreshDeliveryItems();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                KillNumber = "";
                Weight = "";

            }

        }

        /// <summary>
        /// Performs the same insert and reload as the overload above on the caller's open
        /// connection; ProcessBarcodeData and InsertKill call this one.
        /// </summary>
        public async void AddDeliveryItem(SqlConnection scConnection, string strKillNumber)
        {
            try
            {
                int intDeliveryQty = 1;
                switch (SelectedSize)
                {
                    case "FULL BODY":
                        intDeliveryQty = 1;
                        break;
                    case "HALF BODY":
                        intDeliveryQty = 2;
                        break;
                    case "FORE QUARTER":
                        intDeliveryQty = 3;
                        break;
                    case "HIND QUARTER":
                        intDeliveryQty = 4;
                        break;
                    case "RFQR+LFQR":
                        intDeliveryQty = 5;
                        break;
                    case "RHQR+LHQR":
                        intDeliveryQty = 6;
                        break;
                    default:
                        break;
                }

                DeliveryItems insertItem = new DeliveryItems()
                {
                    DeliveryID = Converters.ConvertToLong(DeliveryID),
                    KillNumber = Converters.ConvertToLong(strKillNumber),
                    ProductDeliveryQty = intDeliveryQty,
                    DeliveryWeight = Converters.ConvertToDecimal(Weight),
                    Side = SelectedSide
                };

                DBSQLDeliveryItem.InsertDeliveryItem(scConnection, insertItem);
                RefreshDeliveryItems(scConnection);
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                KillNumber = "";
                Weight = "";

            }

        }

        /// <summary>
        /// Two-state button. On "New" it needs a customer, inserts the header from the form, stores
        /// the returned ID in DeliveryID so later items attach to it, sets the label to "Finish"
        /// and reloads both lists. On "Finish" it only sets the label back, and DeliveryID and the
        /// form keep their values until ClearForm runs.
        /// </summary>
        public async void NewDelivery()
        {
            try
            {
                if (NewDeliveryLabel == "New")
                {
                    if (SelectedCustomer != null)
                    {
                        Delivery insertDelivery = new Delivery()
                        {
                            DeliveryTruckRegNo = TruckRego,
                            OperatorCode = AppSettings.Instance.Operator.OperatorCode,
                            CustomerID = SelectedCustomer.CustomerID,
                            DeliveryNote = Note,
                            DeliveryDespatchDate = DeliveryDate
                        };

                        // The insert returns the new key, which is written both to the object and
                        // to DeliveryID.
                        insertDelivery.DeliveryID = DBSQLDelivery.InsertDelivery(MyDeclaration.SQLConnectionString, insertDelivery);
                        DeliveryID = insertDelivery.DeliveryID.ToString();
                        NewDeliveryLabel = "Finish";
                        RefreshDeliveries();
                        RefreshDeliveryItems();
                    }
                    else
                        throw new Exceptions.AlertException("No Customer Selected!");

                }
                else
                {
                    NewDeliveryLabel = "New";
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Saves the update popup's copy of the header. A null UpdateSelectedCustomer throws here
        /// and is reported by ManageExceptions. The confirmation appears only when the update
        /// reports more than zero rows, but the list is reloaded either way.
        /// </summary>
        public async void UpdateDelivery()
        {
            try
            {
                long lngClearCount = 0;
                long lngDeliveryID = Converters.ConvertToLong(UpdateDeliveryID);
                lngClearCount = DBSQLDelivery.UpdateDelivery(MyDeclaration.SQLConnectionString, lngDeliveryID, UpdateTruckRego, AppSettings.Instance.Operator.OperatorCode, UpdateSelectedCustomer.CustomerID, UpdateNote, UpdateDeliveryDate);
                if (lngClearCount > 0)
                    await Alert("Alert", "Delivery Updated!", "OK");
                RefreshDeliveries();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Loads SelectedDelivery into the Update* fields and opens the update popup at index 1,
        /// leaving the open delivery in the main form unchanged.
        /// </summary>
        public async void SelectUpdateDelivery()
        {
            await ScreenLoading("Loading...");
            try
            {
                if (SelectedDelivery != null)
                {
                    UpdateDeliveryID = SelectedDelivery.DeliveryID.ToString();
                    UpdateSelectedCustomer = CustomerList.FirstOrDefault(i => i.CustomerID == SelectedDelivery.CustomerID);
                    UpdateTruckRego = SelectedDelivery.DeliveryTruckRegNo;
                    UpdateNote = SelectedDelivery.DeliveryNote;
                    UpdateDeliveryDate = SelectedDelivery.DeliveryDespatchDate;
                    ShowPopup(1);
                }
                else
                    await Alert("Alert", "No Delivery Selected!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Resets the header and entry fields, using the same size and side defaults that Init
        /// sets. It does not touch the item list or DeliveryCount.
        /// </summary>
        public void ClearForm()
        {
            DeliveryDate = DateTime.Now;
            DeliveryID = "";
            Note = "";
            TruckRego = "";
            SelectedCustomer = null;
            Weight = "";
            KillNumber = "";
            SelectedTare = null;
            SelectedSize = "FULL BODY";
            SelectedSide = "";
        }

        /// <summary>
        /// Clears all three mode flags, then sets one: 0 is search, 1 is update and 2 is manual
        /// tare, each with its own title and height. Any other index leaves every flag false and
        /// keeps the last title and height, but the popup still opens.
        /// </summary>
        public void ShowPopup(int intIndex)
        {
            IsUpdate = false;
            IsView = false;
            IsManualTare = false;
            switch (intIndex)
            {
                case 0:
                    IsView = true;
                    PopupTitle = "Search Delivery";
                    PopupHeight = 450;
                    break;
                case 1:
                    IsUpdate = true;
                    PopupTitle = "Update";
                    PopupHeight = 350;
                    break;
                case 2:
                    IsManualTare = true;
                    PopupTitle = "Manual Tare";
                    PopupHeight = 150;
                    break;
            }
            IsPopup = true;
        }

        /// <summary>
        /// Reads the gross weight from the scale web service into Weight, then applies the tare the
        /// same way AddKill does.
        /// </summary>
        public async void GetWeight()
        {
            
            await ScreenLoading("Loading...");
            try
            {
                // The service address is set before the call so the client goes to the configured
                // scale service.
                PCSWebService.WebServiceUri = AppSettings.Instance.PCSWebServiceOldUrl;
                Weight = await PCSWebService.Client.GetBoningRoomEntryCarcassWeightAsync();

                // A reading that converts to -1 or less is reported as invalid. Zero passes this
                // test, but InsertKill then refuses any weight that is not above both zero and the
                // tare.
                if (Converters.ConvertToDecimal(Weight) > -1)
                {
                    if (SelectedTare != null)
                    {
                        // A tare whose description contains "MANUAL TARE", in any letter case,
                        // opens the manual tare popup, and SetManualTare later calls InsertKill
                        // with the typed value. Any other tare is subtracted at once.
                        if (SelectedTare.TareDesc.ToUpper().Contains("MANUAL TARE"))
                        { ShowPopup(2); }
                        else
                            InsertKill(SelectedTare.Weight);
                    }
                    else
                        await Alert("Alert", "Tare Weight not selected!", "OK");
                }
                else
                    await Error("Error", "Scale Weight Invalid!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        /// <summary>
        /// Uses the same tare handling as GetWeight but takes whatever Weight already holds, such
        /// as a weight typed by the operator.
        /// </summary>
        public async void AddKill()
        {
            await ScreenLoading("Loading...");
            try
            {
                if (SelectedTare != null)
                {
                    if (SelectedTare.TareDesc.ToUpper().Contains("MANUAL TARE"))
                    { ShowPopup(2); }
                    else
                        InsertKill(SelectedTare.Weight);
                }
                else
                    await Alert("Alert", "Tare Weight not selected!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }
        /// <summary>
        /// Saves a manual or scale item: the gross Weight less the tare becomes the net Weight. For
        /// example, a 265.4 gross with a 15.4 tare gives 250.0. A tare at or above the gross is
        /// refused as an invalid weight.
        /// </summary>
        public async void InsertKill(decimal decTare)
        {
            // One connection serves the kill check, the header update and the item insert, and it
            // is closed in finally.
            using (WebService.SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            { 
                scConnection.Open();
                 try
                {
                    // The kill number comes from KillNumber, typed in or left there by a scan when
                    // the scan-insert switch is off.
                    string strMessage = FormCheckWithKillNumber();

                    if (strMessage == "")
                    {
                        long lngKillNumber = Converters.ConvertToLong(KillNumber);

                        if (DBSQLKill.CheckKill(scConnection, lngKillNumber))
                        {
                            // Weight holds the gross reading on entry and the net weight after the
                            // subtraction below.
                            decimal decWeight = Converters.ConvertToDecimal(Weight);

                            if (decWeight > 0 && decWeight > decTare)
                            {
                                decWeight = decWeight - decTare;
                                // Written back because AddDeliveryItem reads the weight from this
                                // property.
                                Weight = decWeight.ToString();

                                if (SelectedSide == null)
                                    SelectedSide = "";

                                long lngDeliveryID = Converters.ConvertToLong(DeliveryID);
                                // The header is saved from the form before the item is added, as
                                // in the scan path. This path does not compare against the kill,
                                // batch or delivery totals the way ProcessBarcodeData does.
                                DBSQLDelivery.UpdateDelivery(scConnection, lngDeliveryID, TruckRego, AppSettings.Instance.Operator.OperatorCode, SelectedCustomer.CustomerID, Note, DeliveryDate);

                                // AddDeliveryItem clears KillNumber and Weight once it finishes.
                                AddDeliveryItem(scConnection, KillNumber);
                            }
                            else
                                await Error("Error", "Weight is invalid!", "OK");
                        }
                        else
                        {
                            throw new Exceptions.AlertException("Invalid kill number (" + KillNumber + ") not found!");
                        }

                    }
                    else
                        await Error("Error", strMessage, "OK");
                }
                catch (Exception ex)
                {
                    await ManageExceptions(ex, "An error has occured!", true);
                }
                finally
                {
                    scConnection.Close();
                }
            }            
        }

        /// <summary>
        /// Handles the manual tare popup. A tare above zero goes to InsertKill while Weight still
        /// holds the gross reading, and the popup closes in finally whatever the outcome.
        /// </summary>
        public async void SetManualTare()
        {
            try
            {
                decimal decTare = Converters.ConvertToDecimal(ManualTare);
                if (decTare > 0)
                {
                    InsertKill(decTare);
                }
                else
                    await Alert("Alert", "Manual Tare is invalid!", "OK");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                IsPopup = false;
            }
        }

        public override async void Init(object initData)
        {
            base.Init(initData);
            try
            {
                // Config is read from the local database. A missing barcode format is created with
                // the default "*" and inserted on the SQL server; an insert result below 1 is
                // reported, but loading continues with the default.
                Config tmpCfg = App.Database.GetConfig("CarcassBarcodeFormat");
                if (tmpCfg == null)
                {
                    tmpCfg = new Config()
                    {
                        ConfigKey = "CarcassBarcodeFormat",
                        ConfigValue = m_strBarcodeFormat,
                        ConfigDescription = "Carcass Barcode Format"
                    };

                    long lngRes = await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, tmpCfg);
                    if (lngRes < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }
                // Holds either the stored format or the default; m_strBarcodeFormat describes how
                // the format is read.
                m_strBarcodeFormat = tmpCfg.ConfigValue;
                // Without this key, the scan-insert switch stays true.
                tmpCfg = App.Database.GetConfig("EnableLoadOutWeightLostPercentage");
                if (tmpCfg != null)
                {
                    m_blnEnableLoadOutWeightLostPercentage = Converters.ConvertToBoolean(tmpCfg.ConfigValue);
                }

                // These strings must match the size strings tested in AddDeliveryItem and
                // ProcessBarcodeData exactly; a size that matches none is stored with code 1.
                SizeList = new List<string>() { "FULL BODY", "HALF BODY", "FORE QUARTER", "HIND QUARTER", "RFQR+LFQR", "RHQR+LHQR" };
                SelectedSize = "FULL BODY";

                // The empty first entry means no side; a scan can still set LEFT or RIGHT from a
                // barcode letter.
                SideList = new List<string>() { "", "RIGHT", "LEFT" };
                SelectedSide = "";

                // Tare weights come from the SQL server with an empty filter and customers from
                // the local database. CustomerList must be filled before SelectDelivery or
                // SelectUpdateDelivery can match a customer.
                TareList = DBSQLTareWeight.GetTareWeight(MyDeclaration.SQLConnectionString, "");
                CustomerList = await App.Database.GetCustomers();
                RefreshDeliveries();
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
            finally
            {
                // Clears the loading overlay when loading ends, even after an error.
                ScreenFinished();
            }

        }

        /// <summary>
        /// Views the is appearing.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">E.</param>
        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Accepts scans again once the page is shown.
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Reuses the scan guard so scans are dropped while another page is in front.
            m_blnScannerBusy = true;
        }
    }
}
