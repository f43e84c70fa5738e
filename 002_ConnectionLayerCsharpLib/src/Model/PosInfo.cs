using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// Terminal information, filled by MobilePosAdapter_getPosInfo; all empty before a terminal is
    /// connected. The first numTids entries of tids are used.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class PosInfo
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
        public string softwareRelease;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
        public string productCode;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
        public string productRelease;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
        public string matricola;

        public int numTids;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
        public TidInfo[] tids;
    }
}
