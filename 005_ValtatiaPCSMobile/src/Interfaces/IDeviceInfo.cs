/*
 * Contract that returns the device ID, model and serial number as strings.
 */
namespace Valtatia.PCS.Mobile.Interfaces
{
    public interface IDeviceInfo
    {
        string GetDeviceID();
        string GetDeviceModel();
        string GetDeviceSerialNumber();
    }
}
