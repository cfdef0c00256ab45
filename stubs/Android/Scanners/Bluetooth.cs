// Stand-in: Android.Bluetooth. The device's bonded devices come from its settings (BluetoothDevices =
// Name@MAC, comma separated; BluetoothEnabled = true/false). An RFCOMM socket to a bonded scanner
// connects off-device; each barcode fed to Android.StandIn.ScannerHardware arrives on every connected
// socket's input stream as the scanner sends it: the ASCII bytes followed by a carriage return.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using Android.StandIn;

namespace Android.Bluetooth
{
	public sealed class BluetoothAdapter : Java.Lang.Object
	{
		private static readonly BluetoothAdapter ms_baDefault = new BluetoothAdapter();

		/// <summary>The adapter; null when the device has none (setting BluetoothEnabled = none).</summary>
		public static BluetoothAdapter DefaultAdapter => AndroidDevice.GetSetting("BluetoothEnabled", "true") == "none" ? null : ms_baDefault;

		public bool IsEnabled => bool.Parse(AndroidDevice.GetSetting("BluetoothEnabled", "true"));

		public ICollection<BluetoothDevice> BondedDevices
		{
			get
			{
				return AndroidDevice.GetSetting("BluetoothDevices", "")
					.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
					.Select(s => s.Split('@'))
					.Where(a => a.Length == 2)
					.Select(a => new BluetoothDevice(a[0], a[1]))
					.ToList();
			}
		}
	}

	public sealed class BluetoothDevice : Java.Lang.Object
	{
		internal BluetoothDevice(string strName, string strAddress) { Name = strName; Address = strAddress; }

		public string Name { get; }
		public string Address { get; }

		public BluetoothSocket CreateRfcommSocketToServiceRecord(Java.Util.UUID uuid) => new BluetoothSocket(this, uuid);
		public BluetoothSocket CreateInsecureRfcommSocketToServiceRecord(Java.Util.UUID uuid) => new BluetoothSocket(this, uuid);
	}

	public sealed class BluetoothSocket : Java.Lang.Object
	{
		private static readonly Java.Util.UUID ms_uuidSerial = Java.Util.UUID.FromString("00001101-0000-1000-8000-00805f9b34fb");
		private readonly Java.Util.UUID m_uuidService;
		private readonly ChannelStream m_csInput = new ChannelStream();
		private readonly Action<string, string> m_actReader;

		internal BluetoothSocket(BluetoothDevice bdDevice, Java.Util.UUID uuidService)
		{
			RemoteDevice = bdDevice;
			m_uuidService = uuidService;
			m_actReader = (strBarcode, strSymbology) => m_csInput.Push(Encoding.ASCII.GetBytes(strBarcode + "\r"));
		}

		public BluetoothDevice RemoteDevice { get; }
		public bool IsConnected { get; private set; }
		public Stream InputStream => m_csInput;

		/// <summary>Connects; a scanner offers only the serial port profile.</summary>
		public Task ConnectAsync()
		{
			if (!m_uuidService.Equals(ms_uuidSerial))
				return Task.FromException(new Java.IO.IOException("Service discovery failed"));
			IsConnected = true;
			ScannerHardware.Attach(m_actReader);
			return Task.CompletedTask;
		}

		public void Close()
		{
			ScannerHardware.Detach(m_actReader);
			IsConnected = false;
			m_csInput.Complete();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
				Close();
		}

		/// <summary>A read-only stream of the bytes the scanner sent.</summary>
		private class ChannelStream : Stream
		{
			private readonly Channel<byte[]> m_chBytes = Channel.CreateUnbounded<byte[]>();
			private byte[] m_abytPending = Array.Empty<byte>();
			private int m_intPendingOffset;

			public void Push(byte[] abytData) => m_chBytes.Writer.TryWrite(abytData);
			/// <summary>The socket closed: a read blocked on it fails, as a Java socket stream's does.</summary>
			public void Complete() => m_chBytes.Writer.TryComplete(new Java.IO.IOException("bt socket closed, read return: -1"));

			/// <summary>
			/// As a Java stream read through .NET's Stream.ReadAsync: the token is looked at before the
			/// read starts only; a blocked read ends when data comes or the socket is closed.
			/// </summary>
			public override async Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
			{
				cancellationToken.ThrowIfCancellationRequested();
				if (m_intPendingOffset >= m_abytPending.Length)
				{
					if (!await m_chBytes.Reader.WaitToReadAsync())
						return 0;
					m_chBytes.Reader.TryRead(out m_abytPending);
					m_intPendingOffset = 0;
				}
				int intCount = Math.Min(count, m_abytPending.Length - m_intPendingOffset);
				Array.Copy(m_abytPending, m_intPendingOffset, buffer, offset, intCount);
				m_intPendingOffset += intCount;
				return intCount;
			}

			public override int Read(byte[] buffer, int offset, int count) => ReadAsync(buffer, offset, count, CancellationToken.None).GetAwaiter().GetResult();

			public override bool CanRead => true;
			public override bool CanSeek => false;
			public override bool CanWrite => false;
			public override long Length => throw new NotSupportedException();
			public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
			public override void Flush() { }
			public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
			public override void SetLength(long value) => throw new NotSupportedException();
			public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
		}
	}
}
