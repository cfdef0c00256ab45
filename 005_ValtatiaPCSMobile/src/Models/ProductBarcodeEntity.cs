using System;

namespace Valtatia.PCS.Mobile.Models
{
    /// <summary>
    /// What one scanned product barcode says (product, quantity, weight, serial number and dates),
    /// filled by the BarcodeHelper parsers together with the product's own details from the local
    /// cache. The Has* flags tell which values the barcode itself carried.
    /// </summary>
    public partial class ProductBarcodeEntity
    {
        #region Barcode
        public string FullBarcode { get; set; } = string.Empty;
        public string ProductEANBarcode { get; set; } = string.Empty;
        public string ProductSerialNo { get; set; } = string.Empty;
        public string ProductExternalSerialNo { get; set; } = string.Empty;
        /// <summary>
        /// The serial number as a number (-1 when ProductSerialNo is not numeric), for the lookups
        /// by product code and serial.
        /// </summary>
        public long SerialNo => Helpers.Converters.ConvertToLong(ProductSerialNo);
        public int PalletNo { get; set; }
        public bool IsPallet { get; set; }
        #endregion Barcode

        #region Product
        public string ProductCode { get; set; } = string.Empty;
        public string ProductDescription { get; set; } = string.Empty;
        public string ProductPackage { get; set; } = string.Empty;
        public string ProductCategoryDescription { get; set; } = string.Empty;
        public string GradeCode { get; set; } = string.Empty;
        public string ProductExport { get; set; } = string.Empty;
        public int ProductSpeciesCode { get; set; }
        public int ProductTypeID { get; set; }
        public bool ProductTraceble { get; set; }
        public bool SupplyAsTraceable { get; set; }
        public bool? ProductWeightBase { get; set; }
        public decimal? ProductFixedWeight { get; set; }
        public decimal? ProductMinWeight { get; set; }
        public decimal? ProductPrice { get; set; }
        public bool PiecesDependant { get; set; }
        public int Pieces { get; set; }
        #endregion Product

        #region Quantities and dates
        public decimal ProductQty { get; set; }
        public decimal ProductWeight { get; set; }
        public decimal? BarcodePrice { get; set; }
        public DateTime? UseBy { get; set; }
        public DateTime? PackedDate { get; set; }
        public DateTime? ProductionDate { get; set; }
        #endregion Quantities and dates

        #region Flags
        public bool HasCount { get; set; }
        public bool HasNetWeight { get; set; }
        public bool HasSerialNo { get; set; }
        public bool HasUseBy { get; set; }
        public bool HasBestBeforeDate { get; set; }
        public bool HasPackedDate { get; set; }
        public bool HasProductionDate { get; set; }
        public bool HasAmountPayable { get; set; }
        #endregion Flags

        #region Methods
        /// <summary>
        /// Sets ProductQty by the parser's rules (BarcodeHelper): the count the barcode carries,
        /// else the product's pieces for a pieces-dependent product, else 1.
        /// </summary>
        public void CalculateQty()
        {
            if (HasCount)
                return;
            ProductQty = PiecesDependant && Pieces > 0 ? Pieces : 1;
        }
        #endregion Methods
    }
}
