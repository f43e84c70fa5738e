/*
 * Specialises the inherited transaction-result command for close-session results. run defers to
 * the base run, then accepts only a non-null result whose operation type is close session.
 * getResponse reuses the base header struct and appends the result code and the remote and local
 * totals.
 */
using System;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    public class GetCloseSessionResultCommand : GetTransactionResultCommand
    {
        [Serializable]
        public struct CloseSessionResultStruct
        {
            public TransactionResultStruct transactionResultBase;
            public int result;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
            public string remoteTotals;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 17)]
            public string localTotals;
        }

        private CloseSessionResultStruct closeSessionResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
            {
                return false;
            }
            
            // This check is what makes the cast in getResponse valid; getResponse assumes that run
            // returned true.
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_CLOSESESSION)
            {
                return false;
            }

            return true;
        }

        public override byte[] getResponse()
        {
            // Its returned bytes are discarded; only transactionResultStruct, copied next, is used
            // afterwards.
            base.getResponse();

            closeSessionResultStruct.transactionResultBase = transactionResultStruct;

            CloseSessionResult closeSessionResult = (CloseSessionResult)transactionResult;
            closeSessionResultStruct.result = (int)closeSessionResult.getResult();
            closeSessionResultStruct.remoteTotals = closeSessionResult.getRemoteTotals();
            closeSessionResultStruct.localTotals = closeSessionResult.getLocalTotals();
            
            return getBytes(closeSessionResultStruct);
        }
    }
}
