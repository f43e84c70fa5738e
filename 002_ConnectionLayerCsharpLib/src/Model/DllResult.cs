using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    [StructLayout(LayoutKind.Sequential)]
    public class DllResult
    {
        public TransactionResult responseBase;

        /// <summary>
        /// The acquirers, each field followed by ';'.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 999)]
        public string acquirerList;
    }
}
