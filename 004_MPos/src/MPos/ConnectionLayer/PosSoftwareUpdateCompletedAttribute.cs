/*
 * Marker attribute without members, applicable to methods only.
 */
using System;

namespace MPos.ConnectionLayer
{
    [AttributeUsage(AttributeTargets.Method)]
    public class PosSoftwareUpdateCompletedAttribute : Attribute
    {
    }
}
