/*
 * Forwards a payment reversal request to the adapter. run checks the header type and that the
 * block is at least as long as ReversePaymentCommandStruct, then copies the bytes into that
 * struct. It passes terminalId, paymentIdTrx, transactionId and the two additional data fields to
 * reversePayment. getResponse answers with a fixed acknowledgement.
 */
using System;
using System.Runtime.InteropServices;
using System.Net.Sockets;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class ReversePaymentCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_REVERSEPAYMENT)
            {
                return false;
            }

            // A short block returns false, so the gateway keeps looking and ends by logging an
            // unknown command.
            if (command == null || command.Length < Marshal.SizeOf(typeof(ReversePaymentCommandStruct)))
            {
                return false;
            }

            // The array is pinned only for the copy. The struct holds its own strings afterwards,
            // so the handle is freed at once.
            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            ReversePaymentCommandStruct reversePaymentInputBuffer = (ReversePaymentCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(ReversePaymentCommandStruct));
            gchCommand.Free();

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().reversePayment(
                 reversePaymentInputBuffer.terminalId,
                 reversePaymentInputBuffer.paymentIdTrx,
                 reversePaymentInputBuffer.transactionId,
                 reversePaymentInputBuffer.addDataField47,
                 reversePaymentInputBuffer.addDataField48);

            return true;
        }

        public override byte[] getResponse()
        {
            ReversePaymentResponse reversePaymentResponse = new ReversePaymentResponse();
            reversePaymentResponse.response.type = 0;
            reversePaymentResponse.result = 1;
            return getBytes(reversePaymentResponse);
        }

        /// <summary>
        /// Offsets follow from field order. After the header come fields of 9, 64, 64, 256 and 256
        /// characters, and the sender must use the same layout.
        /// </summary>
        [Serializable]
        public struct ReversePaymentCommandStruct
        {
            public CommandStruct commandBase;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String paymentIdTrx;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String transactionId;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String addDataField47;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String addDataField48;
        };

        [Serializable]
        public struct ReversePaymentResponse
        {
            public ResponseStruct response;

            public int result;
        }
    }
}
