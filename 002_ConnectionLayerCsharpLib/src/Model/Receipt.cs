using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// A receipt in the gateway's fixed layout: always 200 row slots, of which the first
    /// numReceiptRows are used.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class Receipt
    {
        public int numReceiptRows;
        public int signatureRequired;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 200)]
        public ReceiptRow[] rows;
    }
}
