/*
 * Unpacks a reversal request from fixed-size string fields and passes them to the adapter's
 * reverseReactivePayment. run returns false for another header type or a buffer shorter than the
 * marshalled struct. The reply is a fixed acknowledgement.
 */
using System;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Reversal of an earlier payment identified by its card and authorization data, under its
    /// own type; it calls reverseReactivePayment.
    /// </summary>
    public class ReverseReactivePaymentCommand : Command
    {

        /// <summary>
        /// Each string block length includes the terminator. terminalId keeps 8 characters,
        /// paymentIdTrx and transactionId 63, the two additional data fields 255, cardPAN 5 and
        /// AIIC 11. amount keeps 8, autCode, STAN and date 6, time 4 and preAuthCode 12. The field
        /// order fixes the byte layout.
        /// </summary>
        [Serializable]
        public struct ReverseReactivePaymentCommandStruct
        {
            public Command.CommandStruct commandBase;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public string terminalId;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string paymentIdTrx;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string transactionId;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string addDataField47;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public string addDataField48;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 6)]
            public string cardPAN;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 12)]
            public string AIIC;
            /// <summary>
            /// The amount arrives as text and is passed on unparsed.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public string amount;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
            public string autCode;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
            public string STAN;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 7)]
            public string date;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
            public string time;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 13)]
            public string preAuthCode;
        }

        [Serializable]
        public struct ReversePaymentResponse
        {
            public Command.ResponseStruct response;
            public int result;
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_REVERSEREACTIVEPAYMENT)
                return false;

            if (command == null || command.Length < Marshal.SizeOf(typeof(ReverseReactivePaymentCommandStruct)))
                return false;

            // The array stays pinned only while PtrToStructure copies it into cs.
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            ReverseReactivePaymentCommandStruct cs = (ReverseReactivePaymentCommandStruct)Marshal.PtrToStructure(
                                        handle.AddrOfPinnedObject(), typeof(ReverseReactivePaymentCommandStruct));
            handle.Free();

            // Arguments follow the adapter's parameter order, not the struct's. After the three
            // identifiers come AIIC, amount, autCode, cardPAN, date, preAuthCode, STAN and time,
            // then fields 47 and 48. Reordering struct fields therefore changes the byte layout
            // but not this call.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().reverseReactivePayment(cs.terminalId, cs.paymentIdTrx, cs.transactionId,
                cs.AIIC, cs.amount, cs.autCode, cs.cardPAN, cs.date, cs.preAuthCode, cs.STAN, cs.time, cs.addDataField47, cs.addDataField48);

            return true;
        
        }

        public override byte[] getResponse()
        {
            ReversePaymentResponse response = new ReversePaymentResponse();
            response.response.type = 0;
            // Dispatch acknowledgement only.
            response.result = 1;
            return getBytes(response);
        
        }
    }
}
