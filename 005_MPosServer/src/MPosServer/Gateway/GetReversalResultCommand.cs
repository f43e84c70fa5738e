/*
 * Specializes the transaction-result command for reversals. run lets the base command check the
 * request and load transactionResult, then accepts it only when its operation type is a reversal.
 * getResponse copies the base header, then the reversal's amount, card and acquirer fields, then
 * the extended receipt data, into one fixed-layout struct and returns its bytes. getResponse
 * depends on a preceding run that returned true.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Reads the last transaction result and accepts it only when it belongs to a reversal, which
    /// it sends whole. Any other result, or none, is left to the commands after it.
    /// </summary>
    public class GetReversalResultCommand : GetTransactionResultCommand
    {
        [Serializable]
        public struct ReversalResultStruct
        {
            public GetTransactionResultCommand.TransactionResultStruct transactionResultBase;
            //Reversal Result Base
            public int amount;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public string pan;
            public int cardType;
            public int technologyType;

            /// <summary>
            /// Each ByValTStr field keeps one character less than its SizeConst for the terminator:
            /// acquirerId 11, acquirerName 16, approvalCode 6, merchantId 15, actionCode 3.
            /// </summary>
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
            //Receipt Exteded Data
            public GetRefundResultCommand.ReceiptExtendedDataStruct receiptExtendedDataStruct;
        }

        /// <summary>
        /// Reused across requests. Every field is assigned again in getResponse, so a previous
        /// reversal leaves no trace in the next reply.
        /// </summary>
        ReversalResultStruct reversalResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
                return false;
            // A null result or another operation type makes run return false, so the request falls
            // through to other commands.
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_REVERSAL)
                return false;
            return true;
        }

        public override byte[] getResponse()
        {
            // Only the side of the base call matters here, since its bytes are dropped; it comes
            // before transactionResultStruct is read on the next line.
            base.getResponse();

            reversalResultStruct.transactionResultBase = transactionResultStruct;
            // Safe to cast only after run has seen OPERATION_TYPE_REVERSAL; otherwise this throws.
            ReversalResult result = (ReversalResult)transactionResult;
            reversalResultStruct.amount = result.getAmount();
            reversalResultStruct.pan = result.getPan();
            reversalResultStruct.cardType = (int)result.getCardType();
            reversalResultStruct.technologyType = (int)result.getTechnologyType();
            reversalResultStruct.acquirerId = result.getAcquirerId();
            reversalResultStruct.acquirerName = result.getAcquirerName();
            reversalResultStruct.approvalCode = result.getApprovalCode();
            reversalResultStruct.merchantId = result.getMerchantId();
            reversalResultStruct.actionCode = result.getActionCode();
            // The builder replaces the whole nested struct first, so missing extended data gives
            // empty fields rather than old ones.
            ReceiptExtendedDataStructBuilder.buildReceiptExtendedData(ref reversalResultStruct.receiptExtendedDataStruct, result.getReceiptExtendedData());

            return getBytes(reversalResultStruct);
        }
    }
}
