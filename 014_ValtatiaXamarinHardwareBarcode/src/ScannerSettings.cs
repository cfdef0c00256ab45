namespace Valtatia.Xamarin.HardwareBarcode;

/// <summary>
/// Barcode types to accept. Every symbology starts enabled, so an app only needs to turn off the
/// types it rejects.
/// </summary>
public class ScannerSettings
{
    public bool EnableCode39 { get; set; } = true;
    public bool EnableCode128 { get; set; } = true;
    public bool EnableDataMatrix { get; set; } = true;
    public bool EnableEan13 { get; set; } = true;
    public bool EnableEan8 { get; set; } = true;
    public bool EnableI2of5 { get; set; } = true;
    public bool EnablePdf417 { get; set; } = true;
    public bool EnableQrCode { get; set; } = true;
    public bool EnableUpca { get; set; } = true;
    /// <summary>For advanced users of scanner SDKs: some SDKs allow
    /// the developer to specify barcode symbology by string instead of constant type.</summary>
    public bool EnableOtherSymbologies { get; set; } = true;

    /// <summary>
    /// Feature is not available in all scanner SDKs.
    /// 
    /// <para>If true, accept note that UPC-A barcodes may be converted
    /// to EAN-13 barcodes and returned as such, because UPC-A
    /// barcodes are technically a subset of EAN-13 barcodes.</para>
    /// </summary>
    public bool TryConvertUPCAToEAN13 { get; set; } = false;

    /// <summary>
    /// Gives a copy that later changes to the app's instance do not affect. A new property must be
    /// added here too, or the copy silently keeps its default.
    /// </summary>
    internal ScannerSettings Clone()
    {
        return new ScannerSettings
        {
            EnableCode39 = EnableCode39,
            EnableCode128 = EnableCode128,
            EnableDataMatrix = EnableDataMatrix,
            EnableEan13 = EnableEan13,
            EnableEan8 = EnableEan8,
            EnableI2of5 = EnableI2of5,
            EnablePdf417 = EnablePdf417,
            EnableQrCode = EnableQrCode,
            EnableUpca = EnableUpca,
            EnableOtherSymbologies = EnableOtherSymbologies,
            TryConvertUPCAToEAN13 = TryConvertUPCAToEAN13
        };
    }
}
