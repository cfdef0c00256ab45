/*
 * Reports device identity values for shared code: the Android ID from secure settings, the Build
 * model, and the hardware serial.
 */
using Android.Provider;
using Valtatia.PCS.Mobile.Interfaces;
using Android.App;

[assembly: Xamarin.Forms.Dependency(typeof(Valtatia.PCS.Mobile.Droid.PlatformDependencies.DeviceInfo))]

namespace Valtatia.PCS.Mobile.Droid.PlatformDependencies
{
    public class DeviceInfo : IDeviceInfo
    {
        private string GetDeviceValue(string strKey)
        {
            return Settings.Secure.GetString(Application.Context.ContentResolver, strKey);
        }

        public string GetDeviceID()
        {
            return GetDeviceValue(Settings.Secure.AndroidId);
        }

        public string GetDeviceModel()
        {
            return Android.OS.Build.Model;
        }

        public string GetDeviceSerialNumber()
        {
            // Build.GetSerial needs the READ_PHONE_STATE permission and throws a security
            // exception without it; it is not caught here.
            return Android.OS.Build.GetSerial();
        }
    }
}
