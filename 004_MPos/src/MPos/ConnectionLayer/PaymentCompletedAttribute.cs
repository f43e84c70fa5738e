/*
 * Declares two empty marker attributes that can be applied only to methods.
 */
using System;

namespace MPos.ConnectionLayer
{
    [AttributeUsage(AttributeTargets.Method)]
    public class PaymentCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class PaymentCommandReceived : Attribute { }
}
