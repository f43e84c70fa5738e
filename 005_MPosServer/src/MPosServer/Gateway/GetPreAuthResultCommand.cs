/*
 * Specializes the transaction-result command for pre-authorizations. run first lets the base
 * command check the request and fetch transactionResult, then refuses anything that is not a
 * pre-authorization. getResponse places the base result header, the pre-authorization fields and
 * the extended receipt data into one fixed-layout struct and returns its bytes. The cast in
 * getResponse relies on run having returned true for the same request.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Reads the last transaction result and accepts it only when it belongs to a
    /// pre-authorization of any kind, which it sends whole. Any other result, or none, is left to
    /// the commands after it.
    /// </summary>
    public class GetPreAuthResultCommand : GetTransactionResultCommand
    {
        [Serializable]
        public struct PreAuthResultStruct
        {
            public GetTransactionResultCommand.TransactionResultStruct transactionResultBase;
            //Pre Authorization Result Base
            public int amount;
            /// <summary>
            /// ByValTStr fields hold their SizeConst characters including the terminator. Here pan
            /// keeps at most 19 characters, approvalCode 6, actionCode 3 and preAuthorizationCode
            /// 10; longer values are cut when marshaled.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 20)]
            public string pan;
            public int cardType;
            public int technologyType;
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
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 11)]
            public string preAuthorizationCode;
            //Receipt Exteded Data
            public GetRefundResultCommand.ReceiptExtendedDataStruct receiptExtendedDataStruct;
        }

        /// <summary>
        /// The struct is kept as a field and reused on every call. getResponse assigns each of its
        /// fields each time, including the receipt data, which the builder resets, so nothing from
        /// an earlier result is carried over.
        /// </summary>
        PreAuthResultStruct preAuthResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            // A false result from the base means the header type did not match; the request is
            // then left to other commands.
            if (!base.run(ref commandBase, command))
                return false;
            // A null result also counts as not ours. The following result commands in the list can
            // then answer, or none does.
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_PRE_AUTHORIZATION)
                return false;
            return true;
        }

        public override byte[] getResponse()
        {
            // The returned bytes are thrown away. The call comes before transactionResultStruct is
            // copied into the pre-authorization struct below.
            base.getResponse();

            preAuthResultStruct.transactionResultBase = transactionResultStruct;
            // The cast holds only because run accepted a pre-authorization. A null or differently
            // typed result at this point would throw.
            PreAuthorizationResult result = (PreAuthorizationResult)transactionResult;
            preAuthResultStruct.amount = result.getAmount();
            preAuthResultStruct.pan = result.getPan();
            preAuthResultStruct.cardType = (int)result.getCardType();
            preAuthResultStruct.technologyType = (int)result.getTechnologyType();
            preAuthResultStruct.optype = result.getOptype();
            preAuthResultStruct.acquirerId = result.getAcquirerId();
            preAuthResultStruct.acquirerName = result.getAcquirerName();
            preAuthResultStruct.approvalCode = result.getApprovalCode();
            preAuthResultStruct.merchantId = result.getMerchantId();
            preAuthResultStruct.actionCode = result.getActionCode();
            preAuthResultStruct.posMessage = result.getPosMessage();
            preAuthResultStruct.emvApplicationId = result.getEmvApplicationId();
            preAuthResultStruct.preAuthorizationCode = result.getPreauth_code();
            // Goes through the shared builder, which clears the nested struct before filling it,
            // so a result without extended data sends an empty block.
            ReceiptExtendedDataStructBuilder.buildReceiptExtendedData(ref preAuthResultStruct.receiptExtendedDataStruct, result.getReceiptExtendedData());

            return getBytes(preAuthResultStruct);
        }
    }
}
