/*
 * Describes a terminal to connect to over USB, TCP/IP or a serial port. Each constructor sets
 * CommDeviceType and fills only that transport's fields, leaving the others at null or zero.
 */
using MobilePosAdapterServer;

namespace MPos.ConnectionLayer
{
    public class JalreraD200DeviceIdentifier : DeviceIdentifier
    {
        public JalreraD200DeviceIdentifier(int vendorId, int productId)
        {
            CommDeviceType = CommDeviceType.USB;
            UsbVendorId = vendorId;
            UsbProductId = productId;
        }

        public JalreraD200DeviceIdentifier(string ipAddress, int tcpPort)
        {
            CommDeviceType = CommDeviceType.TCPIP;
            IpAddress = ipAddress;
            IpPort = tcpPort;
        }

        public JalreraD200DeviceIdentifier(string serialPort)
        {
            CommDeviceType = CommDeviceType.SERIAL;
            DeviceName = serialPort;
        }

        public CommDeviceType CommDeviceType { get; set; }

        public string DeviceName { get; set; }

        /// <summary>
        /// Declared with new, so it hides the base member. Code holding a DeviceIdentifier
        /// reference reads the base MacAddress, not this property.
        /// </summary>
        public new string MacAddress { get; set; }

        public string IpAddress { get; set; }

        public int IpPort { get; set; }

        public int UsbVendorId { get; set; }

        public int UsbProductId { get; set; }

        public override DeviceType getDeviceType()
        {
            return DeviceType.DEVICE_TYPE_JALRERA_D200;
        }
    }
}
