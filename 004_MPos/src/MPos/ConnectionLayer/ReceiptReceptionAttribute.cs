/*
 * Member-less marker attribute restricted to method targets.
 */
using System;

namespace MPos.ConnectionLayer
{
	[AttributeUsage(AttributeTargets.Method)]
	public class ReceiptReceptionAttribute : Attribute
	{
	}
}
