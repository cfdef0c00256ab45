/*
 * Lets the user choose a mobile label printer. Init asks SQL Server whether mobile printing
 * exists. If it does, Init rechecks the saved printer ID, loads the printer list and selects the
 * saved printer. If it does not, Init shows an alert. A scanned barcode is read as a printer ID,
 * looked up, and saved to AppSettings as the chosen printer, with every failure passed to
 * ManageExceptions. One busy flag drops scans while a scan is being processed and while the page
 * is hidden.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
namespace Valtatia.PCS.Mobile.Views.System
{
    public class PrintersPageModel : BasePageModel, IBarcodeListener
    {
        #region BARCODE

        /// <summary>
        /// When true, incoming scans are ignored. BarcodeScanned sets it while a scan runs,
        /// ViewIsAppearing clears it and ViewIsDisappearing sets it.
        /// </summary>
        private bool m_blnScannerBusy = false;
        /// <summary>
        /// A second scan that arrives during an await is dropped, not queued. The finally clears
        /// the flag so a failed scan cannot block later ones.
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
        #endregion

        #region PROPERTIES

        // data for printer
        private ObservableCollection<MobileLabelPrinter> m_ocPrinters = new ObservableCollection<MobileLabelPrinter>();
        public ObservableCollection<MobileLabelPrinter> Printers
        {
            get { return m_ocPrinters; }
            set
            {
                m_ocPrinters = value;
                RaisePropertyChanged("Printers");
            }
        }
        private string m_strCurrentPrinter = "Printer: No Printer Selected";
        private MobileLabelPrinter m_mlpPrinter;
        /// <summary>
        /// Keeps the CurrentPrinter label in step with the selection. A null printer shows "No
        /// Printer Selected".
        /// </summary>
        public MobileLabelPrinter Printer
        {
            get { return m_mlpPrinter; }
            set
            {
                m_mlpPrinter = value;
                if (m_mlpPrinter != null)
                {
                    CurrentPrinter = "Printer: " + m_mlpPrinter.Name;
                }
                else
                {
                    CurrentPrinter = "Printer: No Printer Selected";
                }

                RaisePropertyChanged("Printer");
            }
        }

        public string CurrentPrinter
        {
            get
            {
                return m_strCurrentPrinter;
            }
            set
            {
                m_strCurrentPrinter = value;
                RaisePropertyChanged("CurrentPrinter");
            }
        }
        #endregion

        #region METHODS

        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                await ScreenLoading("Please wait");

                if (!NetworkConnection.CheckNetwork())
                {
                    throw new AlertException("Unable to connect to SQL Server, Please check Wifi...");
                }

                // A converted value of -1 is taken as an unreadable barcode. For example, "15"
                // becomes ID 15, which is then looked up.
                Int32 intPrintID = -1;
                intPrintID = Converters.ConvertToInteger(strBarcode);

                if (intPrintID == -1)
                {
                    throw new AlertException("Invalid Printer Barcode");
                }

                // find printer
                MobileLabelPrinter printer = DBSQLMobileLabelPrinter.GetMobilePrinterByID(
                    MyDeclaration.SQLConnectionString, intPrintID);

                if (printer == null)
                {
                    throw new AlertException("Printer could not be found!");
                }

                // Only the settings change here. The Printers list and the Printer property keep
                // their current values.
                AppSettings.Instance.MobileLabelPrinterID = printer.MobileLabelPrinterID;
                AppSettings.Instance.MobilePrinterAvailable = true;
                AppSettings.Instance.MobilePrintingAvailable = true;
                await Alert("Printer", "Printer: " + printer.Name + " selected!", "Ok");
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured processing barcode!", true);
            }
            finally
            {
                // Runs on success and on every error, so each ScreenLoading call gets a matching
                // ScreenFinished.
                ScreenFinished();
            }
        }
        
        #endregion

        #region OVERRIDE

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            // Re-enables scanning each time the page is shown.
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            // Blocks scans while the page is hidden.
            m_blnScannerBusy = true;
        }
        public async override void Init(object initData)
        {
            // The base Init runs before the loading screen and the database calls.
            base.Init(initData);
            await ScreenLoading("Loading...");
            try
            {
                // cheeck for mobile printer setup
                AppSettings.Instance.MobilePrintingAvailable = DBSQLMobileLabelPrinter.MobilePrintingExists(
                    MyDeclaration.SQLConnectionString, true);

                if(AppSettings.Instance.MobilePrintingAvailable)
                {
                    // check current preference
                    AppSettings.Instance.MobilePrinterAvailable = DBSQLMobileLabelPrinter.CheckMobilePrinterByID(
                        MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, true);

                    Printers = new ObservableCollection<MobileLabelPrinter>(DBSQLMobileLabelPrinter.GetMobilePrinters(MyDeclaration.SQLConnectionString));
                    // If the saved ID is not in the loaded list, FirstOrDefault returns null and
                    // the label shows "No Printer Selected".
                    Printer = Printers.FirstOrDefault(c => c.MobileLabelPrinterID == AppSettings.Instance.MobileLabelPrinterID);
                }
                else
                {
                    // In this branch the printer list and the selection are left unchanged.
                    await Alert("Alert", "Mobile Printing Unavailable!", "OK");
                }
            }catch(Exception exc)
            {
                // Any database or network error ends the load here, and the finally still clears
                // the loading screen.
                await ManageExceptions(exc, "An error has occured initial data load!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }
        #endregion

    }
}
