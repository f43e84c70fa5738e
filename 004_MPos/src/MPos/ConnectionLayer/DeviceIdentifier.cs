/*
 * Abstract device key that reports its DeviceType; ConnectionLayerService chooses PosStubPlugin
 * when that type is DEVICE_TYPE_STUB.
 */
namespace MPos.ConnectionLayer
{
    public abstract class DeviceIdentifier
    {
        public abstract DeviceType getDeviceType();
    }
}
