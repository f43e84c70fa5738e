/*
 * Method-only marker attribute, at most one per method, carrying no data.
 */
using System;

namespace MPos.ConnectionLayer
{
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
    public class ConnectionLayerStartedAttribute : Attribute
    {
    }
}
