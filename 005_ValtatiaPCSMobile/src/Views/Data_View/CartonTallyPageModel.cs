/*
 * Scanner input enters through BarcodeScanned, which uses a busy flag to drop scans that arrive
 * while one is still being processed, and passes each barcode to ProcessBarcode. ProcessBarcode
 * parses the label, resets the tally when the product changes, refuses repeats through a set of
 * full barcodes, and adds the label's quantity and weight to the totals. The view's appearing and
 * disappearing handlers set the flags so that scans are ignored while the page is hidden. The
 * product and total fields are exposed as properties that raise change notifications for the bound
 * view.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    /// <summary>
    /// Page model for tallying scanned cartons of one product: each scanned label adds its
    /// quantity and weight to the totals. A label of another product starts a new tally, a label
    /// already counted is refused, and ClearTallyCommand starts over.
    /// </summary>
    public class CartonTallyPageModel : BasePageModel, IBarcodeListener
    {
        #region Attributes

        /// <summary>
        /// True while a scan is being processed and while the view is hidden; BarcodeScanned drops
        /// any scan that arrives while this is true.
        /// </summary>
        private bool m_blnScannerBusy;
        private bool m_blnViewHidden;
        private string m_strProductCode;
        private string m_strProductDescription;
        private decimal m_decTotalQty;
        private decimal m_decTotalWeight;
        /// <summary>
        /// Full barcodes counted for the current product; it is cleared with the totals, so after a
        /// product change or clear the same carton counts again.
        /// </summary>
        private readonly HashSet<string> m_hsBarcodes = new HashSet<string>();

        #endregion

        #region Constructor

        public CartonTallyPageModel()
        {
            ClearTallyCommand = new Command(ClearTally);
        }

        #endregion

        #region Properties

        public string ProductCode
        {
            get => m_strProductCode;
            set { m_strProductCode = value; RaisePropertyChanged(nameof(ProductCode)); }
        }

        public string ProductDescription
        {
            get => m_strProductDescription;
            set { m_strProductDescription = value; RaisePropertyChanged(nameof(ProductDescription)); }
        }

        public decimal TotalQty
        {
            get => m_decTotalQty;
            set { m_decTotalQty = value; RaisePropertyChanged(nameof(TotalQty)); }
        }

        public decimal TotalWeight
        {
            get => m_decTotalWeight;
            set { m_decTotalWeight = value; RaisePropertyChanged(nameof(TotalWeight)); }
        }

        public Command ClearTallyCommand { get; }

        #endregion

        #region Events

        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            // A scan arriving during an awaited ProcessBarcode is dropped, not queued.
            if (m_blnScannerBusy) return;

            m_blnScannerBusy = true;
            try
            {
                await ProcessBarcode(strBarcode, strSymbologyName);
            }
            finally
            {
                // Restoring the hidden flag instead of false keeps scans blocked if the page
                // disappeared while this scan was awaited.
                m_blnScannerBusy = m_blnViewHidden;
            }
        }

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnViewHidden = false;
            m_blnScannerBusy = false;
        }

        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            m_blnScannerBusy = true;
        }

        #endregion

        #region Command Functions

        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            try
            {
                var pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                if (pbeBarcode == null) throw new AlertException("Barcode is invalid!");

                // ProductCode starts null and is empty after a clear, so the first parsed label
                // normally takes this branch.
                if (pbeBarcode.ProductCode != ProductCode)
                {
                    ClearTally();
                    ProductCode = pbeBarcode.ProductCode;
                    ProductDescription = pbeBarcode.ProductDescription;
                }

                // HashSet.Add returns false for a barcode already present, so a repeat throws
                // before the totals change.
                if (!m_hsBarcodes.Add(pbeBarcode.FullBarcode))
                    throw new AlertException("Carton has already been counted!");

                // Two distinct labels of quantity 12 and weight 5.5 give TotalQty 24 and
                // TotalWeight 11.0.
                TotalQty += pbeBarcode.ProductQty;
                TotalWeight += pbeBarcode.ProductWeight;
                EmitSuccess();
            }
            catch (ProductNotFoundException ex)
            {
                await ProductNotFound(ex, strBarcode, strSymbolName, "");
            }
            catch (Exception ex)
            {
                // Every exception other than ProductNotFoundException ends up here with the
                // generic message.
                await ManageExceptions(ex, "Scanning has failed, please check the logs!", true);
            }
        }

        private void ClearTally()
        {
            // The setters below raise change notifications, so the bound view shows the reset at
            // once.
            m_hsBarcodes.Clear();
            ProductCode = string.Empty;
            ProductDescription = string.Empty;
            TotalQty = 0;
            TotalWeight = 0;
        }

        #endregion
    }
}
