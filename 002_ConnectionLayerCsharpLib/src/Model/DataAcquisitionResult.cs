/*
 * Holds the native data acquisition reply, and data has room for 2048 characters plus the
 * terminating null.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    [StructLayout(LayoutKind.Sequential)]
    public class DataAcquisitionResult
    {
        public int result;
        public int actionValue;
        public int formatCode;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string data;
    }
}
