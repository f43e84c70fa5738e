/*
 * Empty marker attribute with no members, allowed on methods only.
 */
using System;

namespace MPos.ConnectionLayer
{
	[AttributeUsage(AttributeTargets.Method)]
	public class PosConnectionAttribute : Attribute
	{
	}
}
