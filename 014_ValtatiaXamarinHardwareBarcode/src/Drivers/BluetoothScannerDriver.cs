using Android.Bluetooth;
using Android.OS;
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Java.Util;
using Xamarin.Forms;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
	/// <summary>
	/// Represents a Bluetooth serial port barcode scanner
	/// </summary>
	internal class BluetoothScannerDriver : ScannerDriver
	{
		#region Fields

		/// <summary>
		/// Bluetooth RFCOMM UUID
		/// </summary>
		private const string BLUETOOTH_RFCOMM_UUID = "00001101-0000-1000-8000-00805f9b34fb";

		/// <summary>
		/// Milliseconds to sleep after an empty read
		/// </summary>
		private const int SLEEP_TIME_MS = 200;

		/// <summary>
		/// Bluetooth adapter instance
		/// </summary>
		private BluetoothAdapter m_baAdapter = null;
		/// <summary>
		/// Bluetooth device instance
		/// </summary>
		private BluetoothDevice m_bdDevice = null;
		/// <summary>
		/// Bluetooth socket instance
		/// </summary>
		private BluetoothSocket m_bsSocket = null;
		/// <summary>
		/// Bluetooth communication thread cancellation token
		/// </summary>
		private CancellationTokenSource m_ctsCancel = null;

		#endregion Fields

		#region Properties

		/// <summary>
		/// Gets or sets the scanner device identification
		/// </summary>
		public override string DeviceID { get; set; }

		#endregion Properties

		#region Methods

		/// <summary>
		/// Gets a list of valid Bluetooth scanner devices
		/// </summary>
		/// <returns>List of valid Bluetooth scanner devices</returns>
		public static Task<List<DeviceInfo>> GetBluetoothDevicesAsync()
		{
			// Every failure, including a missing permission or no adapter, yields an empty list
			// rather than an exception.
			List<DeviceInfo> lstDevices = new List<DeviceInfo>();

			try
			{
				if(global::Android.App.Application.Context.CheckSelfPermission(global::Android.Manifest.Permission.Bluetooth) == Android.Content.PM.Permission.Granted)
				{
					if(BluetoothAdapter.DefaultAdapter != null)
					{
						foreach(BluetoothDevice bdDevice in BluetoothAdapter.DefaultAdapter.BondedDevices)
						{
							// The MAC address becomes the device ID. OpenAsync later matches it
							// case-insensitively.
							lstDevices.Add(new DeviceInfo(bdDevice.Name, bdDevice.Address, DeviceType.BluetoothSerial));
						}
					}
				}
			}
			catch
			{
			}

			// The work is synchronous and wrapped in a completed task to match the async driver
			// API.
			return Task.FromResult(lstDevices);
		}

		/// <summary>
		/// Creates a new instance of the Bluetooth scanner class
		/// </summary>
		public BluetoothScannerDriver()
		{
			// DefaultAdapter is null on hardware without Bluetooth, and OpenAsync reads it without
			// a check.
			m_baAdapter = BluetoothAdapter.DefaultAdapter;
		}

		/// <summary>
		/// Opens the scanner device
		/// </summary>
		public override async Task OpenAsync()
		{
			// The device must already be bonded. No discovery or pairing is done here.
			if(m_baAdapter.IsEnabled == false)
				throw new ApplicationException("Bluetooth is not turned on");

			//Find the Bluetooth device
			m_bdDevice = null;
			foreach(BluetoothDevice bdDevice in m_baAdapter.BondedDevices)
			{
				// If more than one bonded device matches, the last match wins.
				if(string.Equals(bdDevice.Address, DeviceID, StringComparison.OrdinalIgnoreCase) == true)
					m_bdDevice = bdDevice;
			}

			//Did we find it?
			if(m_bdDevice == null)
				throw new ApplicationException("Specified Bluetooth scanner not found");

			//Setup the communications
			try
			{
				//Create the socket
				if(Build.VERSION.SdkInt >= BuildVersionCodes.GingerbreadMr1)
					m_bsSocket = m_bdDevice.CreateInsecureRfcommSocketToServiceRecord(UUID.FromString(BLUETOOTH_RFCOMM_UUID));
				else
					m_bsSocket = m_bdDevice.CreateRfcommSocketToServiceRecord(UUID.FromString(BLUETOOTH_RFCOMM_UUID));
				//Create the cancel token
				m_ctsCancel = new CancellationTokenSource();
				//Attempt to connect
				await m_bsSocket.ConnectAsync();
				//Start the comms thread
#pragma warning disable CS4014 // Because this call is not awaited, execution of the current method continues before the call is completed
				Task.Run(async () =>
				{
					// A read failure or cancellation ends the loop and closes the connection.
					// Callers get no separate notification.
					try
					{
						await BluetoothCommsLoop();
					}
					catch
					{
						await CloseAsync();
					}
				});
#pragma warning restore CS4014 // Because this call is not awaited, execution of the current method continues before the call is completed
			}
			catch
			{
				//Cleanup
				if(m_ctsCancel != null)
				{
					// Partial setup is undone so that a failed open leaves no socket or token
					// behind.
					m_ctsCancel.Dispose();
					m_ctsCancel = null;
				}
				if(m_bsSocket != null)
				{
					m_bsSocket.Close();
					m_bsSocket.Dispose();
					m_bsSocket = null;
				}
				m_bdDevice = null;
				//Forward the exception
				throw;
			}
		}

		/// <summary>
		/// Closes the scanner device
		/// </summary>
		public override Task CloseAsync()
		{
			//Stop the comms thread
			// The comms loop calls this too when its read fails on close, so each field is taken
			// once (Interlocked) and the two callers never dispose the same object.
			CancellationTokenSource ctsCancel = Interlocked.Exchange(ref m_ctsCancel, null);
			if(ctsCancel != null)
			{
				// Cancelling the token stops the comms loop before its next read.
				ctsCancel.Cancel();
				ctsCancel.Dispose();
			}
			//Close the device communications
			BluetoothSocket bsSocket = Interlocked.Exchange(ref m_bsSocket, null);
			if(bsSocket != null)
			{
				bsSocket.Close();
				bsSocket.Dispose();
			}
			m_bdDevice = null;
			return Task.CompletedTask;
		}

		/// <summary>
		/// Updates the scanner device settings
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		public override Task UpdateConfig(ScannerSettings ssSettings)
		{
			//No configuration options
			return Task.CompletedTask;
		}

		/// <summary>
		/// Process scanner data
		/// </summary>
		private async Task BluetoothCommsLoop()
		{
			//Main thread loop
			byte[] abytBuffer = new byte[256];
			int intOffset;
			StringBuilder sbBarcode = new StringBuilder();
			// Bytes are accumulated across reads, so a barcode split over several packets is
			// rebuilt. For example, "12" then "34\r" gives "1234".
			while(m_ctsCancel.IsCancellationRequested == false)
			{
				//Read data from the barcode scanner
				int intRead = await m_bsSocket.InputStream.ReadAsync(abytBuffer, 0, abytBuffer.Length, m_ctsCancel.Token);

				//Byte processing
				if(intRead > 0)
				{
					//Byte loop
					for(intOffset = 0; intOffset < intRead; ++intOffset)
					{
						//Get raw character
						byte bytReceived = abytBuffer[intOffset];

						//Check for end of barcode character
						if(bytReceived == 0 || (bytReceived >= 0x09 && bytReceived <= 0x0D))
						{
							//Check for a barcode
							if(sbBarcode.Length > 0)
							{
								//Barcode has arrived
								OnBarcodeScanned(sbBarcode.ToString());
								// NUL and the control bytes 0x09 to 0x0D (tab, LF, VT, FF, CR) end
								// a barcode. Consecutive terminators, such as CRLF, produce no
								// empty scans because empty buffers are skipped.
								sbBarcode.Clear();
							}
						}
						else
						{
							//Add to barcode
							sbBarcode.Append((char)bytReceived);
						}
					}
				}
				else
				{
					//We should give up the thread for a little bit
					Thread.Sleep(SLEEP_TIME_MS);
				}
			}
		}

		/// <summary>
		/// Processes a barcode
		/// </summary>
		/// <param name="strBarcode">Complete barcode</param>
		private void OnBarcodeScanned(string strBarcode)
		{
			//Invoke the event on the main thread
			Device.BeginInvokeOnMainThread(() =>
			{
				//Raise the event
				OnScan(strBarcode, string.Empty);
			});
		}

		#endregion Methods
	}
}
