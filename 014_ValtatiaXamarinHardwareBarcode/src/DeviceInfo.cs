/*
 * Immutable description of an attached barcode device by name, ID and DeviceType, built only
 * inside this assembly.
 */
namespace Valtatia.Xamarin.HardwareBarcode;

/// <summary>Describes an attached barcode device.</summary>
public class DeviceInfo
{
    public string Name { get; }
    public string ID { get; }
    public DeviceType Type { get; }

    internal DeviceInfo(string strName, string strID, DeviceType dtType)
    {
        Name = strName;
        ID = strID;
        Type = dtType;
    }
}
