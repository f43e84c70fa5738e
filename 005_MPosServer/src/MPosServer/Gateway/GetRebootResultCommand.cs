using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
using MPosServer.Logging;

namespace MPosServer.Gateway
{  
    public class GetRebootResultCommand: GetTransactionResultCommand
    {
  
        [Serializable]
        public struct RebootCommandStruct
        {            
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
            if (transactionResult.getOperationType() != OperationType.REBOOT)
                return false;
            if (command == null || command.Length < Marshal.SizeOf(typeof(RebootCommandStruct)))
                return false;
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            RebootCommandStruct cs = (RebootCommandStruct)Marshal.PtrToStructure(
                                        handle.AddrOfPinnedObject(), typeof(RebootCommandStruct));
            handle.Free();
            if (cs.actionBitmap.Length == 4)
                MobilePosAdapter.getInstance().reboot(cs.actionBitmap);

            return true;
        }

        public override byte[] getResponse()
        {
            base.getResponse();

            rebootResultStruct.transactionResultBase = transactionResultStruct;

            return getBytes(rebootResultStruct);
        }
    
    }
}
