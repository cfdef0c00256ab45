/*
 * Internal callback that receives a scanned barcode's text and its symbology name.
 */
namespace Valtatia.PCS.Mobile.Interfaces
{
    internal interface IBarcodeListener
    {
        void BarcodeScanned(string strBarcode, string strSymbologyName);
    }
}
