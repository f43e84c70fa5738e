/*
 * Lays out one acquirer's totals with an explicit size of 72 bytes. The 17-byte name is padded to
 * 20 so the next int is 4-byte aligned, and 13 ints add 52, giving 20 + 52 = 72.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// Totals of one acquirer in a TotalResult.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Size = 72)]
    public struct TotalAcquirer
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
        public string acquirerName;
        public int DCCOperationType;
        public int PaymentTotals;
        public int PaymentNumber;
        public int ReversalTotals;
        public int ReversalNumber;
        public int CashBackCreditPaymentNumber;
        public int TipCreditPaymentsTotals;
        public int TipCreditPaymentNumber;
        public int CreditRefundsTotals;
        public int CreditRefundsNumber;
        public int ToNotifyPaymentsTotals;
        public int ToNotifyPaymentNumber;
        public int AcquirerTotals;
    }
}
