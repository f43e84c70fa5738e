/*
 * Method-only marker attribute; it declares no members at all.
 */
using System;

namespace MPos.ConnectionLayer
{
	[AttributeUsage(AttributeTargets.Method)]
	public class ReversalCompletedAttribute : Attribute
	{
	}
}
