/*
 * Holds the settings for a device connection: an identifier, a communication type with its list of
 * choices, a name, MAC and IP endpoint, and USB vendor and product ids.
 */
using System.Collections.ObjectModel;

namespace Connection.Layer.Csharp.Demo.src.Model;

public class ConnectRequest
{
    /// <summary>
    /// Creating the list here means CommDeviceTypes is not null unless it is reassigned. The string
    /// properties stay null until they are set.
    /// </summary>
    public ConnectRequest()
    {
        CommDeviceTypes = new ObservableCollection<ComboBoxItem>();
    }

    public int DeviceIdentifier { get; set; }

    public int CommDeviceType { get; set; }

    public ObservableCollection<ComboBoxItem> CommDeviceTypes { get; set; }

    public string DeviceName { get; set; }

    public string MacAddress { get; set; }

    public string IpAddress { get; set; }

    public int IpPort { get; set; }

    public int UsbVendorId { get; set; }

    public int UsbProductId { get; set; }
}
