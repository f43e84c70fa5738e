/*
 * Marker attribute with no members, usable only on methods.
 */
using System;

namespace MPos.ConnectionLayer
{
	[AttributeUsage(AttributeTargets.Method)]
	public class PosConnectionErrorAttribute : Attribute
	{
	}
}
