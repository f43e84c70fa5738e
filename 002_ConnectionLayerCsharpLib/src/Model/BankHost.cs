/*
 * Lays out the bank host settings in declaration order so the marshaller can copy them to and from
 * a native struct of the same shape. Its text fields are fixed-size inline character arrays.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// The bank host a parameter download (DLL) connects to.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class BankHost
    {
        public int hostConnectionType;
        /// <summary>
        /// Sixteen slots hold at most 15 characters plus the terminating null, so a longer address
        /// is cut off when marshalled.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
        public string ipAddress;
        public int tcpPort;
        public int hostTransportProtocol;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)]
        public string gtId;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string gprsAPN;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
        public string gprsUserName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
        public string gprsPassword;
        public int tlsCertificateId;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 11)]
        public string personalizationId;
        public int gtIndex;
        public bool ignoreConnectionParameters;
    }
}
