/*
 * Declares marker attributes that carry no data and may be put only on methods. Code can then find
 * a recipient's handler for a given event by looking for the attribute on its methods.
 */
using System;

namespace MPos.ConnectionLayer
{
    /// <summary>
    /// Marker attributes for recipient methods, found by Utility.findMethodWithAnnotation: the
    /// Bluetooth link events of a stream server and the completion events of the operations.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class BluetoothDataReceivedAttribute : Attribute { }
    /// <summary>
    /// AllowMultiple keeps its default of false, so a method carries this marker at most once.
    /// Different markers can still be stacked on one method.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class BluetoothConnectionDroppedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class StatusMessageReceivedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class RebootCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class PreAuthorizationCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class TotalsSessionCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class CloseSessionCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class DataAcquisitionCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class CardInteractionCompletedAttribute : Attribute { }
    [AttributeUsage(AttributeTargets.Method)]
    public class SendFileToPosCompletedAttribute : Attribute { }
    /// <summary>
    /// Like the others, it holds no properties, so it only tags a method.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class PosWifiOpReqAttribute : Attribute { }
}
