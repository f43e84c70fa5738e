using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// One terminal id of the terminal (a GT slot) in PosInfo.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct TidInfo
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
        public string tid;
        public int posStatusCode;
        public int originalIndex;
        public long tidAbilitations;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
        public string currency;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
        public string countrycode;
    }
}
