/*
 * Sends a pre-authorization request to the adapter. run checks the header type and that the block
 * covers PreAutorizationCommandStruct, then copies the bytes into that struct and forwards its
 * fields. getResponse returns a fixed acknowledgement. The struct's field order follows the
 * sender's layout, not the order of the adapter call's parameters.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace MobilePosAdapterServer
{
    class PreAuthorizationCommand : Command
    {
        public override byte[] getResponse()
        {
            PreAutorizationResult response = new PreAutorizationResult();
            response.response.type = 0;
            response.result = 1;

            return getBytes(response);
        }

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_PRE_AUTHORIZATION)
            {
                return false;
            }

            // Too-short blocks are declined with false rather than read, and the gateway then
            // tries the remaining commands.
            if (command == null || command.Length < Marshal.SizeOf(typeof(PreAutorizationCommandStruct)))
            {
                return false;
            }

            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            PreAutorizationCommandStruct preAuthzInputBuffer = (PreAutorizationCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(PreAutorizationCommandStruct));
            gchCommand.Free();

            // The arguments are reordered here: transactionId is passed before optype and
            // preAuthorizationCode, although it follows them in the struct.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().preAuthorization(
                 preAuthzInputBuffer.terminalId,
                 preAuthzInputBuffer.amount,
                 preAuthzInputBuffer.transactionId,
                 preAuthzInputBuffer.optype,
                 preAuthzInputBuffer.preAuthorizationCode,
                 preAuthzInputBuffer.addDataField47,
                 preAuthzInputBuffer.addDataField48
                 );

            return true;
        }

        /// <summary>
        /// After the header, the layout is a 9-character terminalId, amount, optype, an
        /// 11-character code, a 64-character transactionId and two 256-character fields. Changing
        /// the size of any of these shifts every field after it.
        /// </summary>
        [Serializable]
        public struct PreAutorizationCommandStruct
        {
            public CommandStruct commandBase;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;

            public int amount;

            public int optype;

            /// <summary>
            /// Occupies 11 bytes of the layout, so the fields after it depend on it being there.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 11)]
            public String preAuthorizationCode;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String transactionId;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String addDataField47;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String addDataField48;
        }

        [Serializable]
        public struct PreAutorizationResult
        {
            public ResponseStruct response;

            public int result;

        }
    }
}
