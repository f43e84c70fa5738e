/*
 * Holds the extended receipt fields as 25 inline text slots of 65 characters each, in declaration
 * order. With the default ANSI character set each slot is 65 bytes, so the block spans 25 × 65 =
 * 1625 bytes with no padding.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// Extended receipt data of a payment, reversal, refund or pre-authorization result.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class ReceiptExtendedData
    {
        /// <summary>
        /// Every slot keeps at most 64 characters, and a longer value is cut to 64 plus the null
        /// when marshalled to native code.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string ticketNumberEcho;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string warnCardIn;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string transactionIdentifier;
        /// <summary>
        /// aid and aid_l16 are separate slots of the same size, and neither is derived from the
        /// other.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string aid;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string tvr;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string ac;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string iad;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string arc;
        /// <summary>
        /// Only order and sizes matter to the native layout, so renaming a field is harmless, but
        /// reordering or resizing one shifts every field after it.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string appl_label;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string atc;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string tcc;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string tt;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string trCC;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string un;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string tsi;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string tac;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string cvmr;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string auc;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string aip;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string iac;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string cid;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string ops;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string applPN;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string ctq;
        /// <summary>
        /// This is the last slot, so a field added after it lengthens the struct, and the native
        /// side must have the same field in the same place.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
        public string aid_l16;
    }
}
