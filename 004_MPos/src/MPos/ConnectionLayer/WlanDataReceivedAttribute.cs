/*
 * Marks the recipient method invoked when the Wlan transport receives data.
 */
using System;

namespace MPos.ConnectionLayer {

	[AttributeUsage(AttributeTargets.Method)]
	public class WlanDataReceivedAttribute : Attribute {
	}
}
