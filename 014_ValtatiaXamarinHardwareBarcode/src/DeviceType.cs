namespace Valtatia.Xamarin.HardwareBarcode
{
    /// <summary>
    /// Names the scanner family a caller asks OpenAsync to use.
    /// </summary>
    public enum DeviceType
	{
		Datalogic,
		Honeywell,
		Zebra,
		BluetoothSerial,
		MSPointOfService,
		ScanSKU
	}
}
