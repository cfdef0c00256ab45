using System;
using System.Threading.Tasks;

namespace Valtatia.Xamarin.HardwareBarcode.Drivers
{
	/// <summary>
	/// Represents a hardware barcode scanner driver
	/// </summary>
	internal abstract class ScannerDriver : Java.Lang.Object, IDisposable
	{
		#region Fields

		/// <summary>
		/// Whether this class has been disposed
		/// </summary>
		private bool m_blnDisposed = false;

		#endregion Fields

		#region Properties

		/// <summary>
		/// Gets or sets the scanner device identification
		/// </summary>
		public abstract string DeviceID { get; set; }

		#endregion Properties

		#region Methods

		/// <summary>
		/// Opens the scanner device
		/// </summary>
		public abstract Task OpenAsync();

		/// <summary>
		/// Closes the scanner device
		/// </summary>
		public abstract Task CloseAsync();

		/// <summary>
		/// Updates the scanner device settings
		/// </summary>
		/// <param name="ssSettings">Scanner settings to apply</param>
		public abstract Task UpdateConfig(ScannerSettings ssSettings);

		/// <summary>
		/// Enables the scanner device to process barcode scans
		/// </summary>
		public virtual Task EnableAsync()
		{
			// Drivers with nothing to toggle, such as Bluetooth, inherit these no-op defaults.
			return Task.CompletedTask;
		}

		/// <summary>
		/// Disables the scanner device from processing barcode scans
		/// </summary>
		public virtual Task DisableAsync()
		{
			return Task.CompletedTask;
		}

		/// <summary>
		/// Handles the pause event from the activity
		/// </summary>
		public virtual void OnPause()
		{
		}

		/// <summary>
		/// Handles the resume event from the activity
		/// </summary>
		public virtual void OnResume()
		{
		}

		/// <summary>
		/// Handles the destroy event from the activity
		/// </summary>
		public virtual void OnDestroy()
		{
		}

		/// <summary>
		/// Raises a barcode scanned event
		/// </summary>
		/// <param name="strBarcode">Scanned barcode</param>
		/// <param name="strSymbology">Symbology used to encode the barcode</param>
		protected void OnScan(string strBarcode, string strSymbology)
		{
			//Clean-up symbology names
			switch(strSymbology.Trim().ToUpper())
			{
				// Matching is case-insensitive after trimming. Names that are not listed pass
				// through unchanged, and an empty symbology stays empty.
				case "CODE 128":
				{
					strSymbology = "Code128";
					break;
				}
				case "GS1_128":
				{
					strSymbology = "GS1-128";
					break;
				}
				// Two vendor spellings are mapped to the same name.
				case "DATAMATRIX":
				case "DATA MATRIX":
				{
					strSymbology = "DataMatrix";
					break;
				}
				case "EAN13":
				{
					strSymbology = "EAN-13";
					break;
				}
			}
			//Raise the event
			BarcodeScanned?.Invoke(strBarcode, strSymbology);
		}

		#endregion Methods

		#region Events

		/// <summary>
		/// Represents the barcode scanned event handler
		/// </summary>
		/// <param name="strBarcode">Barcode scanned</param>
		/// <param name="strSymbology">Barcode symbology</param>
		public delegate void BarcodeScannedEventHandler(string strBarcode, string strSymbology);

		/// <summary>
		/// Raised when a barcode is scanned
		/// </summary>
		public event BarcodeScannedEventHandler BarcodeScanned;

		#endregion Events

		#region IDisposable Implementation

		/// <summary>
		/// Frees managed objects
		/// </summary>
		/// <param name="disposing">Whether this instance is disposing</param>
		public new void Dispose(bool disposing)
		{
			//Check not disposed
			if(disposing && m_blnDisposed == false)
			{
				//Close device
				CloseAsync();
				//Defend against multiple dispose calls
				m_blnDisposed = true;
			}
			// The Java peer is still released even when already disposed, so a repeated call is
			// passed on to the base class.
			base.Dispose(disposing);
		}

		/// <summary>
		/// Frees all resources
		/// </summary>
		public new void Dispose()
		{
			// Dispose(true) starts CloseAsync without awaiting it, so closing can still be running
			// after Dispose returns.
			Dispose(true);
		}

		#endregion IDisposable Implementation
	}
}
