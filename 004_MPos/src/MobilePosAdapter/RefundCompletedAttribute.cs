/*
 * Marker attribute with no members, allowed only on methods.
 */
using System;

namespace MobilePosAdapter
{
    [AttributeUsage(AttributeTargets.Method)]
    public class RefundCompletedAttribute : Attribute
    {
    }


}
