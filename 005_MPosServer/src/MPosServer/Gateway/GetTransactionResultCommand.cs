/*
 * Fetches the adapter's transaction result on request and serialises it into a fixed-layout reply.
 * run only stores the TransactionResult object in a field. getResponse, which the gateway calls
 * right after, copies its values into transactionResultStruct, including the receipt built by
 * ReceiptStructBuilder, and returns the bytes. The gateway keeps a single instance of this
 * command, so the struct field carries over from one request to the next.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class GetTransactionResultCommand : Command
    {
        /// <summary>
        /// This is kept as a field and not rebuilt per call. A null result from the adapter
        /// therefore leaves the previous reply's values in place, or an all-default struct before
        /// the first one.
        /// </summary>
        protected GetTransactionResultCommand.TransactionResultStruct transactionResultStruct;
        protected TransactionResult transactionResult;
        public GetTransactionResultCommand.TransactionResultStructs subres;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT)
            {
                return false;
            }
            this.transactionResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getTransactionResult();
            return true;
        }

        public override byte[] getResponse()
        {
            // With no result, the struct is serialised exactly as it stands.
            if (this.transactionResult != null)
            {
                this.transactionResultStruct.responseBase.type = 0;
                this.transactionResultStruct.operationType = (int)transactionResult.getOperationType();
                this.transactionResultStruct.posId = this.transactionResult.getPosId();
                this.transactionResultStruct.terminalId = this.transactionResult.getTerminalId();
                this.transactionResultStruct.transactionId = this.transactionResult.getTransactionId();
                this.transactionResultStruct.transactionResult = (int)this.transactionResult.getTransactionResult();
                this.transactionResultStruct.transactionDate = this.transactionResult.getTransactionDate();
                this.transactionResultStruct.transactionTime = this.transactionResult.getTransactionTime();
                this.transactionResultStruct.stan = this.transactionResult.getStan();
                this.transactionResultStruct.isReceiptPresent = (this.transactionResult.isReceiptPresent() ? 1 : 0);
                // The receipt part is reset first, so a result without a receipt does not send
                // rows left over from an earlier reply.
                this.transactionResultStruct.receipt.numReceiptRows = 0;
                this.transactionResultStruct.receipt.signatureRequired = 0;
                this.transactionResultStruct.receipt.rows = null;
                if (this.transactionResult.isReceiptPresent())
                {
                    ReceiptStructBuilder.buildReceipt(ref this.transactionResultStruct.receipt, this.transactionResult.getReceipt());
                }
            }
            return getBytes(this.transactionResultStruct);
        }

        [Serializable]
        public struct CustomPaymentResultStruct
        {
            public int amount;
            public int currency;
        }

        [Serializable]
        public struct TransactionResultStruct
        {
            public ResponseStruct responseBase;

            public int operationType;

            /// <summary>
            /// Each ByValTStr field reserves SizeConst characters in the layout, and longer strings
            /// are cut to fit when the struct is marshalled.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public String posId;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String transactionId;

            public int transactionResult;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String transactionDate;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 10)]
            public String transactionTime;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
            public String stan;

            public int isReceiptPresent;

            /// <summary>
            /// The receipt is embedded by value, so its full 200-row block is part of the size of
            /// every reply.
            /// </summary>
            public ReceiptStructBuilder.ReceiptStruct receipt;
        }

        [Serializable]
        public struct TransactionResultStructs
        {
            public CustomPaymentResultStruct customPayment;
        }
    }
}
