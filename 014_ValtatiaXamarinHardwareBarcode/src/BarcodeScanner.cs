/*
 * Wraps a platform barcode scanner that Xamarin.Forms DependencyService supplies as an
 * IScannerProxy, and forwards each call to it. The proxy is looked up once and kept in static
 * fields, so all instances share it. If no implementation is registered, the operations do
 * nothing, the Bluetooth flag reads false and the device list is empty. Each instance subscribes
 * to the proxy's scan event when constructed and re-raises it as its own. Dispose removes that
 * subscription and closes the proxy.
 */
using Valtatia.Xamarin.HardwareBarcode.Proxy;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.Xamarin.HardwareBarcode
{
  public class BarcodeScanner
      : IDisposable
  {
    #region Data Members
    private static IScannerProxy              m_spScanner;
    /// <summary>
    /// Records that the lookup was tried, so a null result is cached too and DependencyService is
    /// not asked again on each access.
    /// </summary>
    private static bool                       m_blnScannerInitialized;
    private bool                              m_blnDisposed;
    #endregion

    #region Events
    public event EventHandler<BarcodeScannedEventArgs>          BarcodeScanned;
    #endregion

    #region Static Properties
    public static bool                  EnableBluetoothDevices
    {
      get
      {
        return (Proxy != null && Proxy.EnableBluetoothDevices);
      }
      set
      {
        if (Proxy != null)
        {
          Proxy.EnableBluetoothDevices = value;
        }
      }
    }
    private static IScannerProxy        Proxy
    {
      get
      {
        if (!m_blnScannerInitialized)
        {
          m_spScanner = DependencyService.Get<IScannerProxy>();

          m_blnScannerInitialized = true;
        }

        return (m_spScanner);
      }
    }
    #endregion

    #region Constructor
    public BarcodeScanner()
    {
      if (Proxy != null)
      {
        // The proxy is static, so every live instance adds its own handler and one scan raises
        // BarcodeScanned on each of them.
        Proxy.BarcodeScanned += Proxy_BarcodeScanned;
      }
    }
    #endregion

    #region Async Methods
    public async Task               OpenAsync(DeviceType dtType, string strDeviceName = null)
    {
      if (Proxy != null)
      {
        await Proxy.OpenAsync(dtType, strDeviceName);
      }
    }
    public async Task               CloseAsync()
    {
      if (Proxy != null)
      {
        await Proxy.CloseAsync();
      }
    }
    public Task                     EnableAsync()
    {
      if (Proxy != null)
      {
        return (Proxy.EnableAsync());
      }

      return (Task.CompletedTask);
    }
    public Task                     DisableAsync()
    {
      if (Proxy != null)
      {
        return (Proxy.DisableAsync());
      }

      return (Task.CompletedTask);
    }
    public async Task               SetConfig(ScannerSettings ssSettings)
    {
      if (Proxy != null)
      {
        await Proxy.UpdateConfig(ssSettings);
      }
    }
    #endregion

    #region Static Methods
    public static Task<List<DeviceInfo>>    GetDevicesAsync()
    {
      if (Proxy != null)
      {
        return (Proxy.GetDevicesAsync());
      }

      return (Task.FromResult(new List<DeviceInfo>()));
    }
    #endregion

    #region Event Handlers
    private void Proxy_BarcodeScanned(object sender, BarcodeScannedEventArgs e)
    {
      // Re-raised with this wrapper as sender rather than the proxy.
      BarcodeScanned?.Invoke(this, e);
    }
    #endregion

    #region IDisposable Methods
    /// <summary>
    /// Clean up any resources that are being used.
    /// </summary>
    /// <param name="disposing">boolean indicating whether properties and methods of the class are still allowed to be called</param>
    protected virtual void Dispose(bool disposing)
    {
      if (!m_blnDisposed)
      {
        if (disposing)
        {
          if (Proxy != null)
          {
            Proxy.BarcodeScanned -= Proxy_BarcodeScanned;
            // Dispose cannot be awaited, so it blocks until the close finishes; the proxy is
            // shared, so this closes it for other instances too.
            Proxy.CloseAsync().GetAwaiter().GetResult();
          }
        }

        // Set even when disposing is false, so a second Dispose call does nothing.
        m_blnDisposed = true;
      }
    }
    public void Dispose()
    {
      // Do not change this code. Put cleanup code in Dispose(bool disposing) above.
      Dispose(true);
      GC.SuppressFinalize(this);
    }
    #endregion
  }
}
