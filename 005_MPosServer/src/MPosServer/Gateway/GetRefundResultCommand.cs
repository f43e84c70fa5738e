/*
 * Returns the details of a completed refund. run first lets the base class fetch the transaction
 * result, then accepts it only if its operation type is refund. getResponse copies three groups
 * into one fixed-layout struct and serializes it: the base transaction fields, the refund's card,
 * acquirer and approval data, and its receipt extended data. getResponse casts the stored result
 * to RefundResult, so it depends on an earlier run that returned true.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
namespace MPosServer.Gateway
{
    public class GetRefundResultCommand : GetTransactionResultCommand
    {
        /// <summary>
        /// Holds twenty-five string fields, each marshalled as a 65-character block, so every value
        /// keeps at most 64 characters. The field order here is the order the values appear in the
        /// reply bytes.
        /// </summary>
        [Serializable]
        public struct ReceiptExtendedDataStruct
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public string ticketNumberEcho;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public string warnCardIn;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public string transactionIdentifier;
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
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public string aid_l16;
        }

        [Serializable]
        public struct RefundResultStruct
        {
            /// <summary>
            /// The base transaction fields come first, so the refund data follows them in the
            /// serialized reply.
            /// </summary>
            public GetTransactionResultCommand.TransactionResultStruct transactionResultBase;
            //Refund Result Base
            public int amount;
            /// <summary>
            /// Each ByValTStr block includes the terminator: pan keeps at most 19 characters,
            /// approvalCode 6, actionCode 3 and emvApplicationId 32.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public string pan;
            /// <summary>
            /// These receive the result's enum codes cast to int.
            /// </summary>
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
            public ReceiptExtendedDataStruct receiptExtendedDataStruct;
        }

        RefundResultStruct refundResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
                return false;
            // A null result or any other operation type declines the request, even though the base
            // lookup succeeded.
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_REFUND)
                return false;
            return true;
        }

        public override byte[] getResponse()
        {
            base.getResponse();

            refundResultStruct.transactionResultBase = transactionResultStruct;
            // This cast is valid only because run checked for OPERATION_TYPE_REFUND before
            // getResponse is called.
            RefundResult result = (RefundResult)transactionResult;
            refundResultStruct.acquirerId = result.getAcquirerId();
            refundResultStruct.acquirerName = result.getAcquirerName();
            refundResultStruct.actionCode = result.getActionCode();
            refundResultStruct.amount = result.getAmount();
            refundResultStruct.approvalCode = result.getApprovalCode();
            refundResultStruct.cardType = (int)result.getCardTypeCode();
            refundResultStruct.emvApplicationId = result.getEmvApplicationId();
            refundResultStruct.merchantId = result.getMerchantId();
            refundResultStruct.pan = result.getPan();
            refundResultStruct.posMessage = result.getPosMessage();
            refundResultStruct.technologyType = (int)result.getTechnologyTypeCode();

            // The field is passed by ref, so the helper fills the nested struct field in place.
            ReceiptExtendedDataStructBuilder.buildReceiptExtendedData(ref refundResultStruct.receiptExtendedDataStruct, result.getReceiptExtendedData());

            return getBytes(refundResultStruct);
        }
    }
}
