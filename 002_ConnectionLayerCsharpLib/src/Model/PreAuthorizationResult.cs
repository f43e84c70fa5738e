/*
 * Maps a pre-authorization reply in sequential layout. Its fields follow PaymentResult without
 * cashbackAmount and add optype and preAuthorizationCode, so the two layouts differ and must not
 * be swapped.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// Result of a pre-authorization, an integrative one or a closing one; optype tells them
    /// apart.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class PreAuthorizationResult
    {
        /// <summary>
        /// Comes first, so the common result header opens the layout.
        /// </summary>
        public TransactionResult responseBase;

        public int amount;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
        public string pan;
        public int cardType;
        public int technologyType;
        /// <summary>
        /// Sits between technologyType and acquirerId, so moving it shifts every later field in the
        /// native layout.
        /// </summary>
        public int optype;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 12)]
        public string acquirerId;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
        public string acquirerName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
        public string approvalCode;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
        public string merchantId;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 4)]
        public string actionCode;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
        public string posMessage;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
        public string emvApplicationId;
        /// <summary>
        /// Eleven slots hold at most ten characters plus the null.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 11)]
        public string preAuthorizationCode;

        public ReceiptExtendedData receiptExtendedData;
    }
}
