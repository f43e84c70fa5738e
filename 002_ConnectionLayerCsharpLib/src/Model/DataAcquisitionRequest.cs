/*
 * Carries a data acquisition request to native code, and the field order fixes the native layout.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    [StructLayout(LayoutKind.Sequential)]
    public class DataAcquisitionRequest
    {
        public int actionValue;
        public int timeout;
        public bool customerCancel;
        public bool showOnDisplay;
    }
}
