// Stand-in: the Windows point-of-service barcode scanner API (Windows.Devices.PointOfService and the
// pieces of Windows.Devices.Enumeration / Windows.Storage.Streams / Windows.Foundation it uses). The
// scanners present are the device setting PosScanners (Name@Id, comma separated); a claimed, enabled
// scanner reports each barcode fed to Android.StandIn.ScannerHardware as a DataReceived report.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Android.StandIn;

namespace Windows.Foundation
{
	public delegate void TypedEventHandler<TSender, TResult>(TSender sender, TResult args);
}

namespace Windows.Storage.Streams
{
	public interface IBuffer
	{
		uint Length { get; }
	}

	internal class ByteBuffer : IBuffer
	{
		public ByteBuffer(byte[] abytData) { Data = abytData; }
		public byte[] Data { get; }
		public uint Length => (uint)Data.Length;
	}

	public sealed class DataReader : IDisposable
	{
		private readonly byte[] m_abytData;
		private int m_intOffset;

		private DataReader(byte[] abytData) { m_abytData = abytData; }

		public static DataReader FromBuffer(IBuffer ibBuffer) => new DataReader(((ByteBuffer)ibBuffer).Data);

		public string ReadString(uint uintCodeUnitCount)
		{
			string strText = Encoding.UTF8.GetString(m_abytData, m_intOffset, (int)uintCodeUnitCount);
			m_intOffset += (int)uintCodeUnitCount;
			return strText;
		}

		public void Dispose() { }
	}
}

namespace Windows.Devices.Enumeration
{
	public sealed class DeviceInformation
	{
		internal DeviceInformation(string strName, string strId) { Name = strName; Id = strId; }

		public string Name { get; }
		public string Id { get; }

		public static Task<IReadOnlyList<DeviceInformation>> FindAllAsync(string strSelector)
		{
			// The selector is ignored and every scanner in PosScanners is listed, where Windows
			// filters by the selector's query.
			IReadOnlyList<DeviceInformation> lstDevices = PointOfService.BarcodeScanner.Present()
				.Select(a => new DeviceInformation(a[0], a[1])).ToList();
			return Task.FromResult(lstDevices);
		}
	}
}

namespace Windows.Devices.PointOfService
{
	[Flags]
	public enum PosConnectionTypes : uint
	{
		Local = 1,
		IP = 2,
		Bluetooth = 4,
		All = 0xFFFFFFFF,
	}

	public sealed class BarcodeScanner : IDisposable
	{
		private BarcodeScanner(string strId) { DeviceId = strId; }

		public string DeviceId { get; }

		internal static IEnumerable<string[]> Present()
		{
			return AndroidDevice.GetSetting("PosScanners", "")
				.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
				.Select(s => s.Split('@'))
				.Where(a => a.Length == 2);
		}

		public static string GetDeviceSelector(PosConnectionTypes pctTypes) => "PosBarcodeScanner:" + (uint)pctTypes;

		public static Task<BarcodeScanner> GetDefaultAsync()
		{
			string[] astrFirst = Present().FirstOrDefault();
			return Task.FromResult(astrFirst == null ? null : new BarcodeScanner(astrFirst[1]));
		}

		public static Task<BarcodeScanner> FromIdAsync(string strId)
		{
			return Task.FromResult(Present().Any(a => a[1] == strId) ? new BarcodeScanner(strId) : null);
		}

		/// <summary>
		/// Always succeeds, where Windows gives null when another app holds the claim.
		/// </summary>
		public Task<ClaimedBarcodeScanner> ClaimScannerAsync() => Task.FromResult(new ClaimedBarcodeScanner(DeviceId));

		public void Dispose() { }
	}

	public sealed class BarcodeScannerReport
	{
		internal BarcodeScannerReport(string strLabel, uint uintType)
		{
			ScanDataLabel = new Windows.Storage.Streams.ByteBuffer(Encoding.UTF8.GetBytes(strLabel));
			ScanDataType = uintType;
		}

		public Windows.Storage.Streams.IBuffer ScanDataLabel { get; }
		public uint ScanDataType { get; }
	}

	public sealed class BarcodeScannerDataReceivedEventArgs
	{
		internal BarcodeScannerDataReceivedEventArgs(BarcodeScannerReport bsrReport) { Report = bsrReport; }
		public BarcodeScannerReport Report { get; }
	}

	public sealed class ClaimedBarcodeScanner : IDisposable
	{
		private readonly Action<string, string> m_actReader;

		internal ClaimedBarcodeScanner(string strId)
		{
			DeviceId = strId;
			m_actReader = OnFed;
		}

		public string DeviceId { get; }
		public bool IsEnabled { get; private set; }
		public bool IsDisabledOnDataReceived { get; set; }
		public bool IsDecodeDataEnabled { get; set; }

		public event Windows.Foundation.TypedEventHandler<ClaimedBarcodeScanner, BarcodeScannerDataReceivedEventArgs> DataReceived;
		public event EventHandler<ClaimedBarcodeScanner> ReleaseDeviceRequested;

		public Task EnableAsync()
		{
			if (!IsEnabled)
				ScannerHardware.Attach(m_actReader);
			IsEnabled = true;
			return Task.CompletedTask;
		}

		public Task DisableAsync()
		{
			ScannerHardware.Detach(m_actReader);
			IsEnabled = false;
			return Task.CompletedTask;
		}

		/// <summary>
		/// Does nothing, and ReleaseDeviceRequested is never raised here.
		/// </summary>
		public void RetainDevice() { }

		public void Dispose() => ScannerHardware.Detach(m_actReader);

		private void OnFed(string strBarcode, string strSymbology)
		{
			if (!IsEnabled)
				return;
			if (IsDisabledOnDataReceived)
				DisableAsync();
			// ScanDataType is always 0, which is BarcodeSymbologies.Unknown, whatever symbology
			// was fed. The label is filled even when IsDecodeDataEnabled is false, where Windows
			// gives no label.
			DataReceived?.Invoke(this, new BarcodeScannerDataReceivedEventArgs(new BarcodeScannerReport(strBarcode, 0)));
		}
	}
}
