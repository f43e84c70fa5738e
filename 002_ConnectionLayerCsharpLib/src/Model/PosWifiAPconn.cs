using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// Parameter type of MobilePosAdapter_posWiFiOpReq, which JalreraLibApi does not call.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class PosWifiAPconn
    {
    }
}
