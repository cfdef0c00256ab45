/*
 * Lets a user look up a pallet by typed ID or by scanning its barcode, then reassign its bay code
 * and location by scanning a bay barcode or pressing Update. Scans enter through BarcodeScanned,
 * which serialises them through a busy flag before ProcessBarcode chooses between a bay scan and a
 * pallet scan. Search and Update are bound commands. Every bay change goes through
 * UpdateBayLocation, which writes to SQL Server, saves the pallet in the local database and logs
 * the before and after values.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Pallets
{
    public partial class PalletQueryPage : BasePage
    {

    }

    public class PalletQueryPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// -1 means no pallet ID has been entered or found.
        /// </summary>
        long m_lngPalletID = -1;

        bool m_blnUpdateCommandCanExecute = true;

        /// <summary>
        /// Set while a scan is being processed so that further scans arriving before it completes
        /// are ignored rather than queued.
        /// </summary>
        bool m_blnScannerBusy = false;

        Pallet m_pSelectedPallet = null;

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
                    // Cleared in finally so that a failed scan cannot leave the scanner
                    // permanently blocked.
                    m_blnScannerBusy = false;
                }
            }
        }

        public async Task ProcessBarcode(string strBarcode, string strSymbologyName)
        {
            await ScreenLoading("Loading...");
            try
            {
                BayCodeParser barcodeParser = new BayCodeParser(strBarcode);
                // A bay barcode only counts when a pallet is already selected. An invalid bay
                // code, or no selection, falls through to pallet parsing. Scanning a pallet and
                // then a bay therefore saves the move at once, without pressing Update.
                if (SelectedPallet != null && barcodeParser.IsValid)
                {
                    SelectedPallet.BayCode = barcodeParser.FullBarcode;
                    SelectedPallet.PalletLocationID = barcodeParser.LocationID;
                    await UpdateBayLocation();
                }
                else
                {
                    ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParsePalletBarcode(strBarcode, 9);//Get Pallet No from Scanned Barcode
                    if (pbeBarcode == null)
                    {
                        throw new AlertException($"Invalid Pallet Barcode ({strBarcode})!");
                    }

                    // A failed lookup stores null here, clearing any previous selection before the
                    // alert is raised.
                    SelectedPallet = await Pallet.GetPallet(AppSettings.Instance.SQLConnectionString, pbeBarcode.PalletNo);
                    if (SelectedPallet == null)
                    {
                        throw new AlertException($"Pallet ID ({pbeBarcode.PalletNo}) cannot be found!");
                    }

                    // PalletID is set only after the pallet is found, so a bad scan leaves the old
                    // ID in place.
                    PalletID = pbeBarcode.PalletNo;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public long PalletID
        {
            get
            {
                return m_lngPalletID;
            }
            set
            {
                m_lngPalletID = value;
                RaisePropertyChanged(nameof(PalletID));
            }
        }

        public string EnteredPalletID
        {
            get
            {
                // Example: PalletID 123 shows "123", while the -1 sentinel shows as empty text.
                if (PalletID > -1) 
                    return PalletID + "";
                else
                    return "";
            }
            set
            {
                long lngVal = -1;
                // Text that does not parse as a long, such as "abc", resets PalletID to -1 instead
                // of keeping the last valid value.
                if (long.TryParse(value, out lngVal))
                    PalletID = lngVal;
                else 
                    PalletID = -1;

                RaisePropertyChanged(nameof(EnteredPalletID));
            }
        }

        public Pallet SelectedPallet
        {
            get
            {
                return m_pSelectedPallet;
            }
            set
            {
                m_pSelectedPallet = value;
                RaisePropertyChanged(nameof(SelectedPallet));
            }
        }

        public Command SearchCommand { get; }
        private async void Search()
        {
            try
            {
                // Empty or unparseable input reads back as empty here, so it clears the selection
                // rather than querying the database.
                if (string.IsNullOrWhiteSpace(EnteredPalletID))
                {
                    SelectedPallet = null;
                    return;
                }

                SelectedPallet = await Pallet.GetPallet(AppSettings.Instance.SQLConnectionString, PalletID);
                if (SelectedPallet == null)
                {
                    throw new AlertException($"Pallet ID ({EnteredPalletID}) cannot be found!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
        }

        public Command UpdateCommand { get; }

        private async void Update()
        {
            // Disables the command for the whole save so repeated taps cannot start overlapping
            // updates. It is re-enabled in finally, even on failure.
            m_blnUpdateCommandCanExecute = false;
            UpdateCommand.ChangeCanExecute();
            try
            {
                if (SelectedPallet == null)
                {
                    throw new AlertException("Pallet not selected!");
                }
                await UpdateBayLocation();
                await Alert("Pallet Updated", $"Pallet ID: ({SelectedPallet.PalletID}) Bay Code Updated!");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "", true);
            }
            finally
            {
                m_blnUpdateCommandCanExecute = true;
                UpdateCommand.ChangeCanExecute();
            }
        }

        private async Task UpdateBayLocation()
        {
            // Requires a non-null SelectedPallet, which both callers check first. The steps are
            // awaited in order: bay code, then location on SQL Server, then the local save, then
            // the log entry recording the original and new bay code and location description.
            await SelectedPallet.UpdateBayCode(AppSettings.Instance.SQLConnectionString);
            await SelectedPallet.UpdateLocation(AppSettings.Instance.SQLConnectionString);
            await App.Database.SavePallet(SelectedPallet);
            await DBSQLLog.InsertPCSLogAsync("Pallet Update", $"PCS Mobile Pallet Query - PalletID: {SelectedPallet.PalletID} " +
                                                              $"Bay Code FROM: {SelectedPallet.OriginalBayCode} TO: {SelectedPallet.BayCode} " +
                                                              $"Pallet Location FROM: {SelectedPallet.OriginalPalletLocationDescription} TO: {SelectedPallet.PalletLocationDescription} " +
                                                              "");
        }

        public PalletQueryPageModel()
        {
            SearchCommand = new Command(Search);
            // CanExecute reads the flag that Update toggles, so ChangeCanExecute must be called
            // after each change for the button state to refresh.
            UpdateCommand = new Command(Update, () => m_blnUpdateCommandCanExecute);
        }
    }
}
