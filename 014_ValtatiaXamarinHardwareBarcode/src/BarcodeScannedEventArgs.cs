/*
 * Carries one scanned barcode's text and symbology name to BarcodeScanned handlers; only code in
 * this assembly can create it.
 */
using System;

namespace Valtatia.Xamarin.HardwareBarcode;

/// <summary>Event arguments for the BarcodeScanned event.</summary>
public class BarcodeScannedEventArgs : EventArgs
{
    public string Barcode { get; }
    public string Symbology { get; }

    internal BarcodeScannedEventArgs(string strBarcode, string strSymbology)
    {
        Barcode = strBarcode;
        Symbology = strSymbology;
    }
}
