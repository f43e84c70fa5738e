/*
 * Marks the recipient method Wlan's stream server invokes when the connection drops.
 */
using System;

namespace MPos.ConnectionLayer {

	[AttributeUsage(AttributeTargets.Method)]
	public class WlanConnectionDroppedAttribute : Attribute {

	}
}
