/*
 * Reads back the outcome of a reboot. run accepts the request only when the base
 * transaction-result lookup succeeds and the stored result has the reboot operation type.
 * getResponse then wraps the base transaction fields in a reboot-specific reply.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{  
    public class GetRebootResultCommand: GetTransactionResultCommand
    {
  
        [Serializable]
        public struct RebootCommandStruct
        {            
            /// <summary>
            /// The request layout is the command header followed by a 5-byte action bitmap.
            /// </summary>
            public Command.CommandStruct commandBase;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public byte[] actionBitmap;
        }

        [Serializable]
        public struct RebootResultStruct
        {
            public GetTransactionResultCommand.TransactionResultStruct transactionResultBase;
        }
        
        RebootResultStruct rebootResultStruct;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (!base.run(ref commandBase, command))
                return false;
            // A null result or any other operation type declines the request, even though the base
            // lookup succeeded.
            if (transactionResult == null || transactionResult.getOperationType() != OperationType.OPERATION_TYPE_REBOOT)
                return false;
            return true;
        }

        public override byte[] getResponse()
        {
            // The base call's byte result is dropped. The reply is built from
            // transactionResultStruct, which is read after this call.
            base.getResponse();

            rebootResultStruct.transactionResultBase = transactionResultStruct;

            return getBytes(rebootResultStruct);
        }
    
    }
}
