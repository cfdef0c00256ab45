/*
 * Shows the fields parsed from a scanned barcode on a validation screen. The scanner calls
 * BarcodeScanned, which lets one scan through at a time and passes it to ProcessBarcode.
 * ProcessBarcode parses the text with BarcodeHelper and copies the full barcode and GTIN into
 * bound properties. For each optional field it sets a Has flag and, when the field is present, its
 * value. Failures, including a barcode that cannot be parsed, go through ManageExceptions, and
 * ScreenFinished runs after each attempt that got past ScreenLoading.
 */
using System;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.ViewModels;
using Newtonsoft.Json;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Views.System
{
    /// <summary>
    /// Implements IBarcodeListener so a scanner can deliver scans to it; the displayed state lives
    /// in the backing fields below and reaches the view through property change notifications.
    /// </summary>
    public class BarcodeValidationPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// True while a scan is being processed; scans that arrive meanwhile are dropped, not
        /// queued.
        /// </summary>
        private bool m_blnScannerBusy;

        private ProductBarcodeEntity m_pbeProductBarcodeEntity;

        private Product m_productProduct;

        private string m_strProductEANBarcode;

        private string m_strGtin;
        private string m_strGtinAi;

        private string m_strWeightAi;
        private decimal m_decWeight;

        private string m_strPackagingDate;
        private string m_strPackagingDateAi;

        private long m_lngSerialNumber;
        private string m_strSerialNumberAi;

        private string m_strFullBarcode;

        private decimal m_decProductQty;

        private string m_strUseBy;

        private bool m_blnHasSerialNo = false;
        private bool m_blnHasCount = false;
        private bool m_blnHasNetWeight = false;
        private bool m_blnHasUseBy = false;
        private bool m_blnHasProductionDate = false;
        private bool m_blnHasPackedDate = false;

        private string m_strProductionDate;

        /// <summary>
        /// Each property below writes its backing field and then raises a change notification under
        /// its own name, even when the new value equals the old one, so any bound view refreshes.
        /// </summary>
        public string FullBarcode
        {
            get
            {
                return m_strFullBarcode;
            }
            set
            {
                m_strFullBarcode = value;
                RaisePropertyChanged(nameof(FullBarcode));
            }
        }
        public string Gtin
        {
            get
            {
                return m_strGtin;
            }
            set
            {
                m_strGtin = value;
                RaisePropertyChanged(nameof(Gtin));
            }
        }
        public decimal Weight
        {
            get
            {
                return m_decWeight;
            }
            set
            {
                m_decWeight = value;
                RaisePropertyChanged(nameof(Weight));
            }
        }
        public decimal ProductQuantity
        {
            get
            {
                return m_decProductQty;
            }
            set
            {
                m_decProductQty = value;
                RaisePropertyChanged(nameof(ProductQuantity));
            }
        }
        public string PackagingDate
        {
            get
            {
                return m_strPackagingDate;
            }
            set
            {
                m_strPackagingDate = value;
                RaisePropertyChanged(nameof(PackagingDate));
            }
        }
        public string ProductionDate
        {
            get
            {
                return m_strProductionDate;
            }
            set
            {
                m_strProductionDate = value;
                RaisePropertyChanged(nameof(ProductionDate));
            }
        }
        public string UseBy
        {
            get
            {
                return m_strUseBy;
            }
            set
            {
                m_strUseBy = value;
                RaisePropertyChanged(nameof(UseBy));
            }
        }
        public long SerialNumber
        {
            get
            {
                return m_lngSerialNumber;
            }
            set
            {
                m_lngSerialNumber = value;
                RaisePropertyChanged(nameof(SerialNumber));
            }
        }
        public Product Product
        {
            get
            {
                return m_productProduct;
            }
            set
            {
                m_productProduct = value;
                RaisePropertyChanged(nameof(Product));
            }

        }
        /// <summary>
        /// The Has flags tell the view which optional fields the last parsed scan carried; they are
        /// set on every successful parse, unlike the value properties.
        /// </summary>
        public bool HasPackedDate
        {
            get
            {
                return m_blnHasPackedDate;
            }
            set
            {
                m_blnHasPackedDate = value;
                RaisePropertyChanged(nameof(HasPackedDate));
            }
        }
        public bool HasProductionDate
        {
            get
            {
                return m_blnHasProductionDate;
            }
            set
            {
                m_blnHasProductionDate = value;
                RaisePropertyChanged(nameof(HasProductionDate));
            }
        }
        public bool HasUseBy
        {
            get
            {
                return m_blnHasUseBy;
            }
            set
            {
                m_blnHasUseBy = value;
                RaisePropertyChanged(nameof(HasUseBy));
            }
        }
        public bool HasNetWeight
        {
            get
            {
                return m_blnHasNetWeight;
            }
            set
            {
                m_blnHasNetWeight = value;
                RaisePropertyChanged(nameof(HasNetWeight));
            }
        }
        public bool HasCount
        {
            get
            {
                return m_blnHasCount;
            }
            set
            {
                m_blnHasCount = value;
                RaisePropertyChanged(nameof(HasCount));
            }
        }
        public bool HasSerialNo
        {
            get
            {
                return m_blnHasSerialNo;
            }
            set
            {
                m_blnHasSerialNo = value;
                RaisePropertyChanged(nameof(HasSerialNo));
            }
        }
        /// <summary>
        /// Async void so it can serve as a listener callback. The busy flag is set before the first
        /// await, so a second call made while processing is pending sees it and returns without
        /// doing anything. The finally clears the flag even if ProcessBarcode throws, otherwise
        /// scanning would stay blocked.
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
        public BarcodeValidationPageModel()
        {

        }
        public class BarcodeModel
        {
            public string Name { get; set; }
            public string Value { get; set; }
        }
        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            // ScreenLoading is awaited before the try, so if it throws, neither ManageExceptions
            // nor ScreenFinished runs for this scan.
            await ScreenLoading("Please wait");
            try
            {
                // A null result becomes an AlertException, which the catch below hands to
                // ManageExceptions with the same generic message as any other failure.
                ProductBarcodeEntity pbeProductBarcodeEntity = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName);
                if (pbeProductBarcodeEntity == null)
                {
                    throw new AlertException("Invalid Barcode!");
                }
                // The full barcode and GTIN are copied on every scan, before any optional field is
                // looked at.
                this.FullBarcode = pbeProductBarcodeEntity.FullBarcode;
                this.Gtin = pbeProductBarcodeEntity.ProductEANBarcode;
                // When a field is absent only its flag is cleared; the value property keeps
                // whatever an earlier scan left there, so the flag, not the value, tells whether
                // the value belongs to this scan.
                if (pbeProductBarcodeEntity.HasSerialNo) { this.HasSerialNo = true; this.SerialNumber = pbeProductBarcodeEntity.SerialNo; } else { this.HasSerialNo = false; }
                if (pbeProductBarcodeEntity.HasCount) { this.HasCount = true; this.ProductQuantity = pbeProductBarcodeEntity.ProductQty; } else { this.HasCount = false; }
                if (pbeProductBarcodeEntity.HasNetWeight) { this.HasNetWeight = true; this.Weight = pbeProductBarcodeEntity.ProductWeight; } else { this.HasNetWeight = false; }
                // Dates are shown day first as dd/MM/yyyy, with a two-digit day and month and a
                // four-digit year; because of ?. a flagged but null date leaves the text property
                // null while its Has flag is still true.
                if (pbeProductBarcodeEntity.HasUseBy) { this.HasUseBy = true; this.UseBy = pbeProductBarcodeEntity.UseBy?.ToString("dd/MM/yyyy"); } else { this.HasUseBy = false; }
                if (pbeProductBarcodeEntity.HasProductionDate) { this.HasProductionDate = true; this.ProductionDate = pbeProductBarcodeEntity.ProductionDate?.ToString("dd/MM/yyyy"); } else { this.HasProductionDate = false; }
                if (pbeProductBarcodeEntity.HasPackedDate) { this.HasPackedDate = true; this.PackagingDate = pbeProductBarcodeEntity.PackedDate?.ToString("dd/MM/yyyy"); } else { this.HasPackedDate = false; }

                // Reached only after every property has been updated.
                EmitSuccess();
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured processing barcode!", true);
            }
            finally
            {
                // Runs after both success and the exception path, pairing with the ScreenLoading
                // call above.
                ScreenFinished();
            }
        }
    }
}
