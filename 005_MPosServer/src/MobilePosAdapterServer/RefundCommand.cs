/*
 * Forwards a refund request to the adapter. run checks the header type and the block length,
 * copies the bytes into RefundCommandStruct and calls refund with terminalId, amount and
 * transactionId. getResponse answers with a fixed acknowledgement.
 */
using System;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

using System.Runtime.InteropServices;

namespace MobilePosAdapterServer
{
    class RefundCommand : Command
    {
        public override byte[] getResponse()
        {
            RefundResult response = new RefundResult();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);
        }



        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_REFUND)
            {
                return false;
            }

            // The block must cover the whole struct. Shorter input returns false, and no refund is
            // started.
            if (command == null || command.Length < Marshal.SizeOf(typeof(RefundCommandStruct)))
            {
                return false;
            }

            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            RefundCommandStruct refundInputBuffer = (RefundCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(RefundCommandStruct));
            gchCommand.Free();

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().refund(
                 refundInputBuffer.terminalId,
                 refundInputBuffer.amount,
                 refundInputBuffer.transactionId);

            return true;
        }

        /// <summary>
        /// Unlike the payment structs, this layout has no additional data fields. It holds only the
        /// header, a 9-character terminalId, amount and a 64-character transactionId.
        /// </summary>
        [Serializable]
        public struct RefundCommandStruct
        {
            public CommandStruct commandBase;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;

            public int amount;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String transactionId;
        };

        [Serializable]
        public struct RefundResult
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
