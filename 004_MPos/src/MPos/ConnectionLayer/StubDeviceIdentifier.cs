/*
 * Device identifier that always reports the stub device type.
 */
namespace MPos.ConnectionLayer {

	public class StubDeviceIdentifier : DeviceIdentifier {
		public override DeviceType getDeviceType() {
			return DeviceType.DEVICE_TYPE_STUB;
		}
	}
}
