namespace Valtatia.Xamarin.HardwareBarcode;

/// <summary>
/// Debug flags - optional features not for everyday use.
/// </summary>
public static class DebugFlags
{
    /// <summary>If <see cref="ScannerMethod"/> is <see cref="ScannerMethod.ScanSKULib"/>,
    /// continuous scanning mode can be enabled for debugging purposes.
    /// </summary>
    public static bool ScanSKUContinuousScan { get; set; } = false;
}
