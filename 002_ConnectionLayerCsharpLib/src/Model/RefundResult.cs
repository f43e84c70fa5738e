/*
 * Maps a refund reply in sequential layout. It has PaymentResult's fields minus cashbackAmount,
 * with the same sizes and order otherwise.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    [StructLayout(LayoutKind.Sequential)]
    public class RefundResult
    {
        public TransactionResult responseBase;

        /// <summary>
        /// Directly follows responseBase, because there is no cashback field between amount and pan
        /// as in PaymentResult.
        /// </summary>
        public int amount;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
        public string pan;
        public int cardType;
        public int technologyType;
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
        /// Comes last, so the extended receipt data follows emvApplicationId in the native layout.
        /// </summary>
        public ReceiptExtendedData receiptExtendedData;
    }
}
