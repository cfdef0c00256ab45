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
		ScanSKU,

		// Names the app uses (written against another version of this library), each standing for
		// the driver that serves that device: the built-in imagers the app looks for first, then the
		// types it offers for a manual choice.
		AxiomTC = ScanSKU,
		DatalogicHeron = Datalogic,
		ZebraTC51 = Zebra,
		Motorola = Zebra,
		DolphinDevKit = Honeywell,
		HoneywellRFD = Honeywell,
		ZebraIT40XXX = Zebra,
		ZebraRing = BluetoothSerial
	}
}
