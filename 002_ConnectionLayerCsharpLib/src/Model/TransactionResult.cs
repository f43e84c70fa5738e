using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// The fields every transaction result shares, in the gateway's reply layout; the result
    /// classes begin with it as responseBase.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class TransactionResult
    {
        public int responseType;

        public int operationType;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
        public string posId;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
        public string terminalId;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
        public string transactionId;

        public int transactionResult;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
        public string transactionDate;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 10)]
        public string transactionTime;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
        public string stan;

        public int isReceiptPresent;

        public Receipt receipt;
    }
}
