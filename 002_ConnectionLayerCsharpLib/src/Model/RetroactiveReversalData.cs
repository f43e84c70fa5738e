/*
 * Lays out the original transaction's identifying values as fixed inline text, all strings, in the
 * order native code expects.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// The original transaction a retroactive reversal undoes, as text fields.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class RetroactiveReversalData
    {
        /// <summary>
        /// Six slots keep only five characters, not a full card number.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)]
        public string cardPAN;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 12)]
        public string AIIC;
        /// <summary>
        /// The amount travels as text of up to eight characters, not as an int.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
        public string amount;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
        public string autCode;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
        public string STAN;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
        public string date;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
        public string time;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 13)]
        public string preAuthCode;
    }
}
