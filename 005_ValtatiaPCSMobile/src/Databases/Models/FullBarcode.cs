/*
 * Holds a scanned barcode with its symbol name and an optional supplier code.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class FullBarcode
    {
        #region Properties


        public string SupplierCode { get; set; } = string.Empty;

        public string Barcode { get; set; }

        public string SymbolName { get; set; }

        /// <summary>
        /// Returns false for a null, empty or whitespace SupplierCode, and empty is the default.
        /// </summary>
        public bool HasSupplier
        {
            get { return ! string.IsNullOrWhiteSpace(SupplierCode); }
        }

        #endregion
    }
}
