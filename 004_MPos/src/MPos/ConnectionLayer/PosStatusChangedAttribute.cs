/*
 * Empty attribute that can mark methods only, nothing else.
 */
using System;

namespace MPos.ConnectionLayer
{
	[AttributeUsage(AttributeTargets.Method)]
	public class PosStatusChangedAttribute : Attribute
	{
	}
}
