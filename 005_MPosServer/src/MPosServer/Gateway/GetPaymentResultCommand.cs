/*
 * Extends GetTransactionResultCommand. The base run checks the type and loads transactionResult,
 * and this run then rejects the block unless that result exists and is a payment. getResponse
 * calls the base getResponse and drops its bytes, then copies transactionResultStruct, a base
 * field, into the head of the reply. It then adds the payment fields and the receipt data and
 * marshals the larger PaymentResultStruct.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Reads the last transaction result and accepts it only when it belongs to a payment, which
    /// it sends whole. Any other result, or none, is left to the commands after it.
    /// </summary>
    public class GetPaymentResultCommand : GetTransactionResultCommand
    {
        /// <summary>
        /// The base reply struct is the first member, so the start of this layout matches the plain
        /// transaction result reply byte for byte.
        /// </summary>
        [Serializable]
        public struct PaymentResultStruct
        {
            public GetTransactionResultCommand.TransactionResultStruct transactionResultBase;
            //Payment Result Base
            public int amount;
            public int cashbackAmount;
            /// <summary>
            /// SizeConst counts the terminator, so pan holds at most 19 characters; the other
            /// string fields follow the same rule.
            /// </summary>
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
            //Receipt Exteded Data
            public GetRefundResultCommand.ReceiptExtendedDataStruct receiptExtendedDataStruct;
        }

        /// <summary>
        /// Reused between calls; each getResponse assigns every member but the receipt part, which
        /// the builder fills through a ref.
        /// </summary>
        PaymentResultStruct paymentResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
                return false;
            // A null result or any other operation type gives false, leaving the block to the next
            // command.
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_PAYMENT)
                return false;
            return true;
        }

        public override byte[] getResponse()
        {
            base.getResponse();

            paymentResultStruct.transactionResultBase = transactionResultStruct;
            // The cast holds only because run accepted OPERATION_TYPE_PAYMENT alone, so
            // getResponse must follow a run that returned true.
            PaymentResult result = (PaymentResult)transactionResult;
            paymentResultStruct.amount = result.getAmount();
            paymentResultStruct.cashbackAmount = result.getCashbackAmount();
            paymentResultStruct.pan = result.getPan();
            // Enum values go out as their int values.
            paymentResultStruct.cardType = (int)result.getCardType();
            paymentResultStruct.technologyType = (int)result.getTechnologyType();
            paymentResultStruct.acquirerId = result.getAcquirerId();
            paymentResultStruct.acquirerName = result.getAcquirerName();
            paymentResultStruct.approvalCode = result.getApprovalCode();
            paymentResultStruct.merchantId = result.getMerchantId();
            paymentResultStruct.actionCode = result.getActionCode();
            paymentResultStruct.posMessage = result.getPosMessage();
            paymentResultStruct.emvApplicationId = result.getEmvApplicationId();
            // The receipt fields are written in place, through the ref, into the nested struct of
            // this reply.
            ReceiptExtendedDataStructBuilder.buildReceiptExtendedData(ref paymentResultStruct.receiptExtendedDataStruct, result.getReceiptExtendedData());

            return getBytes(paymentResultStruct);
        }
    }
}
