/*
 * Runs the scanner through ScanDevice, which the static constructor probes once per process.
 * IsValidDevice reports whether that probe succeeded. OpenAsync registers a broadcast receiver for
 * scan results, then opens and configures the device. CloseAsync stops and closes the device and
 * unregisters the receiver. Each received intent stops the scan, decodes the byte payload as ASCII
 * and passes it to OnScan with symbology "UNKNOWN".
 */
using Android.App;
using Android.Content;
using Android.Device;
using Android.Runtime;
using System.Text;
using System.Threading.Tasks;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
	internal class ScanSKU : ScannerDriver
	{
		/// <summary>
		/// Shared by all instances. It stays null when the probe throws, and IsValidDevice tests
		/// exactly that.
		/// </summary>
		private static readonly ScanDevice _device;
		private ScanBroadcastReceiver? _receiver;

		public override string? DeviceID { get; set; }

		static ScanSKU()
		{
			try
			{
				var device = new ScanDevice();
				// Reading IsScanOpened touches the device, so an unusable device throws here
				// before it is kept.
				_ = device.IsScanOpened;
				_device = device;
			}
			catch
			{
				// ignore
			}
		}

		public static bool IsValidDevice()
		{
			return _device != null;
		}

		public override Task OpenAsync()
		{
			// Registers only when no receiver exists, so repeated OpenAsync calls add no second
			// receiver.
			if (_receiver == null)
			{
				_receiver = new ScanBroadcastReceiver(_device, this);
				var filter = new IntentFilter();
				filter.AddAction("scan.rcv.message");
				Application.Context.RegisterReceiver(_receiver, filter);
			}

			if (_device != null)
			{
				if (!_device.IsScanOpened)
				{
					_device.OpenScan();
				}
				if (!_device.IsScanOpened)
				{
					_device.OpenScan();
				}

				_device.SetOutScanMode(0);
				_device.SetScanBeep();
				_device.SetScanUnVibrate();
				_device.IndicatorLightMode = 1;
				_device.ScanLaserMode = DebugFlags.ScanSKUContinuousScan ? 4 : 8;
			}

			return Task.CompletedTask;
		}

		public override Task CloseAsync()
		{
			if (_device != null && _device.IsScanOpened)
			{
				_device.StopScan();
				_device.CloseScan();
			}

			if (_receiver != null)
			{
				Application.Context.UnregisterReceiver(_receiver);
				// Cleared so the next OpenAsync registers a fresh receiver.
				_receiver = null;
			}

			return Task.CompletedTask;
		}

		public override Task UpdateConfig(ScannerSettings ssSettings)
		{
			return Task.CompletedTask;
		}

		private class ScanBroadcastReceiver : BroadcastReceiver
		{
			private readonly ScanSKU _owner;
			private readonly ScanDevice _device;

			public ScanBroadcastReceiver(ScanDevice device, ScanSKU owner)
			{
				_device = device;
				_owner = owner;
			}

			public override void OnReceive(Context? context, Intent? intent)
			{
				try
				{
					var barcode = intent.GetByteArrayExtra("barocode");
					var length = intent.GetIntExtra("length", 0);
					// The scan is stopped on every intent, even one without usable data.
					_device.StopScan();

					if (barcode != null && length > 0)
					{
						// Only the first length bytes are decoded, e.g. a 20-byte buffer with
						// length 13 yields 13 characters.
						var scan = Encoding.ASCII.GetString(barcode, 0, length);
						_owner.OnScan(scan, "UNKNOWN");
					}
				}
				catch
				{
					// ignore
				}
			}
		}
	}
}
