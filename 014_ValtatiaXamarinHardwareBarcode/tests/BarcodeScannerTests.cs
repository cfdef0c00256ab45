/*
 * Drives BarcodeScanner on a simulated hand-held. Its settings are set once for the process and
 * list four vendor libraries, one bonded Bluetooth scanner and one POS scanner. Each test opens a
 * driver, feeds a barcode into ScannerHardware and waits in FeedAsync for the BarcodeScanned
 * event. xUnit creates a new instance per test, so each test gets its own BarcodeScanner, disposed
 * afterwards. The static device settings are shared, so a test that changes them restores them.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Android.StandIn;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Valtatia.Xamarin.HardwareBarcode.Tests
{
	/// <summary>
	/// A hand-held with every vendor's scanner software, a bonded Bluetooth scanner and a POS
	/// scanner; barcodes are fed to its scanner hardware and must come out of BarcodeScanner.
	/// </summary>
	public class BarcodeScannerTests : IDisposable
	{
		/// <summary>
		/// This address appears both in the bonded-device setting and as the ID passed when opening
		/// BluetoothSerial.
		/// </summary>
		private const string BLUETOOTH_MAC = "00:11:22:33:44:55";

		static BarcodeScannerTests()
		{
			AndroidDevice.Root = Path.Combine(Path.GetTempPath(), "valtatia-014-tests-" + Environment.ProcessId);
			AndroidDevice.SetSetting("SharedLibraries", "com.honeywell.android.honeywell_mdm,com.datalogic.device,com.symbol.emdk,android.device");
			// Device entries take the form name@address.
			AndroidDevice.SetSetting("BluetoothDevices", "Ring Scanner@" + BLUETOOTH_MAC);
			AndroidDevice.SetSetting("PosScanners", "POS Scanner@pos-1");
			global::Xamarin.Forms.Forms.Init(Android.App.Application.Context, null);
		}

		private readonly BarcodeScanner m_bsScanner = new BarcodeScanner();

		public void Dispose()
		{
			m_bsScanner.Dispose();
		}

		/// <summary>Feeds a barcode and waits for the scanner's event (null when none comes).</summary>
		private async Task<BarcodeScannedEventArgs> FeedAsync(string strBarcode, string strSymbology)
		{
			// Drivers that open on the main thread (Zebra) must be ready first.
			AndroidDevice.DrainMainThread();
			// RunContinuationsAsynchronously keeps the awaiting test code from running inline on
			// the thread that raises the event.
			var tcsScan = new TaskCompletionSource<BarcodeScannedEventArgs>(TaskCreationOptions.RunContinuationsAsynchronously);
			// TrySetResult ignores any scans after the first.
			EventHandler<BarcodeScannedEventArgs> ehScanned = (s, e) => tcsScan.TrySetResult(e);
			m_bsScanner.BarcodeScanned += ehScanned;
			try
			{
				ScannerHardware.Feed(strBarcode, strSymbology);
				// Waits at most 5 seconds. A null result means no event arrived, and costs the
				// full wait.
				Task tDone = await Task.WhenAny(tcsScan.Task, Task.Delay(5000));
				return tDone == tcsScan.Task ? tcsScan.Task.Result : null;
			}
			finally
			{
				// Detaching in finally keeps handlers from earlier feeds from piling up on the
				// scanner.
				m_bsScanner.BarcodeScanned -= ehScanned;
			}
		}

		[Fact]
		public async Task FedBarcodeReachesBarcodeScannedWithItsSymbology()
		{
			await m_bsScanner.OpenAsync(DeviceType.Honeywell);

			BarcodeScannedEventArgs e = await FeedAsync("9310000000007", "EAN13");

			Assert.NotNull(e);
			Assert.Equal("9310000000007", e.Barcode);
			// The fed vendor name "EAN13" comes out as "EAN-13".
			Assert.Equal("EAN-13", e.Symbology);
		}

		[Theory]
		[InlineData(true, "0012345678905", "EAN-13")]
		[InlineData(false, "012345678905", "UPC_A")]
		public async Task TryConvertUPCAToEAN13ConvertsUpcA(bool blnConvert, string strExpected, string strSymbology)
		{
			await m_bsScanner.OpenAsync(DeviceType.Zebra);
			AndroidDevice.DrainMainThread();
			// The Zebra driver opens on the main thread, so the queue is drained before the config
			// is applied.
			await m_bsScanner.SetConfig(new ScannerSettings { TryConvertUPCAToEAN13 = blnConvert });

			// With conversion on, the 12-digit UPC-A 012345678905 gains a leading 0 to become
			// 0012345678905 and reports EAN-13. With conversion off, the barcode is unchanged and
			// reports UPC_A.
			BarcodeScannedEventArgs e = await FeedAsync("012345678905", "UPCA");

			Assert.NotNull(e);
			Assert.Equal(strExpected, e.Barcode);
			Assert.Equal(strSymbology, e.Symbology);
		}

		[Fact]
		public async Task ZebraDisabledByTheAppStaysDisabledAcrossPauseAndResume()
		{
			await m_bsScanner.OpenAsync(DeviceType.Zebra);
			AndroidDevice.DrainMainThread();
			await m_bsScanner.DisableAsync();

			// The activity goes to the background and comes back while the app has the scanner off.
			Hardware.HardwareScanner.OnPause();
			Hardware.HardwareScanner.OnResume();

			// After the pause and resume the scanner is still off, so this feed times out with
			// null. Enabling it again lets the same barcode through.
			Assert.Null(await FeedAsync("ABC123", "CODE128"));
			await m_bsScanner.EnableAsync();
			Assert.Equal("ABC123", (await FeedAsync("ABC123", "CODE128"))?.Barcode);
		}

		[Theory]
		[InlineData(nameof(DeviceType.Datalogic))]
		[InlineData(nameof(DeviceType.Honeywell))]
		[InlineData(nameof(DeviceType.Zebra))]
		[InlineData(nameof(DeviceType.BluetoothSerial))]
		[InlineData(nameof(DeviceType.MSPointOfService))]
		[InlineData(nameof(DeviceType.ScanSKU))]
		[InlineData(nameof(DeviceType.AxiomTC))]
		[InlineData(nameof(DeviceType.DatalogicHeron))]
		[InlineData(nameof(DeviceType.ZebraTC51))]
		[InlineData(nameof(DeviceType.Motorola))]
		[InlineData(nameof(DeviceType.DolphinDevKit))]
		[InlineData(nameof(DeviceType.HoneywellRFD))]
		[InlineData(nameof(DeviceType.ZebraIT40XXX))]
		[InlineData(nameof(DeviceType.ZebraRing))]
		public async Task EachDeviceTypeOpensItsDriver(string strType)
		{
			// The device type arrives as its enum name and is parsed back into a DeviceType.
			DeviceType dtType = Enum.Parse<DeviceType>(strType);
			// Only BluetoothSerial needs an ID, the bonded scanner's address; every other type
			// opens with null.
			string strId = dtType == DeviceType.BluetoothSerial ? BLUETOOTH_MAC : null;

			await m_bsScanner.OpenAsync(dtType, strId);
			BarcodeScannedEventArgs e = await FeedAsync("ABC123", "CODE128");

			Assert.NotNull(e);
			Assert.Equal("ABC123", e.Barcode);
		}

		[Fact]
		public async Task OpeningAnAbsentScannerFails()
		{
			string strLibraries = AndroidDevice.GetSetting("SharedLibraries");
			// Clearing the libraries makes the Honeywell driver absent. The old value is restored
			// in finally because the setting is shared by all tests.
			AndroidDevice.SetSetting("SharedLibraries", "");
			try
			{
				// ThrowsAsync<Exception> requires the exact type Exception, not a subclass.
				Exception ex = await Assert.ThrowsAsync<Exception>(() => m_bsScanner.OpenAsync(DeviceType.Honeywell));
				Assert.Equal("Scanner device not found", ex.Message);
			}
			finally
			{
				AndroidDevice.SetSetting("SharedLibraries", strLibraries);
			}
		}

		[Fact]
		public async Task GetDevicesListsTheDetectedScannersAndBondedBluetooth()
		{
			// The static flag is turned on so the bonded Bluetooth scanner is included. It is
			// reset in finally for the other tests.
			BarcodeScanner.EnableBluetoothDevices = true;
			try
			{
				var lstDevices = await BarcodeScanner.GetDevicesAsync();

				// The order is asserted exactly: five entries, with no MSPointOfService entry, and
				// the Bluetooth scanner last with its address as ID.
				Assert.Equal(new[] { DeviceType.Honeywell, DeviceType.Datalogic, DeviceType.Zebra, DeviceType.ScanSKU, DeviceType.BluetoothSerial },
					lstDevices.ConvertAll(d => d.Type));
				Assert.Equal(BLUETOOTH_MAC, lstDevices[4].ID);
			}
			finally
			{
				BarcodeScanner.EnableBluetoothDevices = false;
			}
		}
	}
}
