/*
 * Turns a payment request into one of three adapter calls. run checks the header type and that the
 * block covers PaymentCommandStruct, then copies the bytes into that struct. It picks the call
 * from the payment-technology filter and the cashback amount. getResponse returns a fixed
 * acknowledgement that does not depend on which call was made.
 */
using System;
using System.Runtime.InteropServices;
using System.Net.Sockets;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class PaymentCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_PAYMENT)
            {
                return false;
            }

            // Too-short blocks return false. The gateway then tries the other commands and finally
            // logs the block as unknown.
            if (command == null || command.Length < Marshal.SizeOf(typeof(PaymentCommandStruct)))
            {
                return false;
            }

            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            PaymentCommandStruct paymentInputBuffer = (PaymentCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(PaymentCommandStruct));
            gchCommand.Free();

            // The filter field holds at most 4 characters plus a terminator. A value of exactly 4
            // characters selects a filtered call, while an empty or shorter value falls through to
            // the plain payment.
            if (paymentInputBuffer.payTechFilter.Length == 4)
            {
                // A positive cashback amount, for example 500, chooses paymentWithCashback. A
                // value of 0 or less chooses paymentWithFilter, and the cashback field is not
                // passed on.
                if (paymentInputBuffer.cahbackAmount > 0)
                {
                    MPos.ConnectionLayer.MobilePosAdapter.getInstance().paymentWithCashback(
                         paymentInputBuffer.terminalId,
                         paymentInputBuffer.amount,
                         paymentInputBuffer.cahbackAmount,
                         paymentInputBuffer.transactionId,
                         paymentInputBuffer.payTechFilter,
                         paymentInputBuffer.addDataField47,
                         paymentInputBuffer.addDataField48);
                }
                else
                {
                    MPos.ConnectionLayer.MobilePosAdapter.getInstance().paymentWithFilter(
                         paymentInputBuffer.terminalId,
                         paymentInputBuffer.amount,
                         paymentInputBuffer.transactionId,
                         paymentInputBuffer.payTechFilter,
                         paymentInputBuffer.addDataField47,
                         paymentInputBuffer.addDataField48);
                }
            }
            else
            {
                // onlineFlag is used only on this path, and only the value 1 counts as true. The
                // filtered calls never receive it.
                MPos.ConnectionLayer.MobilePosAdapter.getInstance().payment(
                     paymentInputBuffer.terminalId,
                     paymentInputBuffer.amount,
                     paymentInputBuffer.transactionId,
                     paymentInputBuffer.onlineFlag == 1,
                     paymentInputBuffer.addDataField47,
                     paymentInputBuffer.addDataField48);
            }

            return true;
        }

        public override byte[] getResponse()
        {
            PaymentResponse response = new PaymentResponse();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);
        }

        /// <summary>
        /// The struct is read straight from the received bytes, so field order and the SizeConst
        /// values fix the offsets. amount and cahbackAmount follow the header, then come the
        /// 64-character transactionId, onlineFlag, the 5-character filter and the 9-character
        /// terminalId, even though terminalId is passed first to the adapter.
        /// </summary>
        [Serializable]
        public struct PaymentCommandStruct
        {
            public CommandStruct commandBase;

            public int amount;
            public int cahbackAmount;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String transactionId;

            public int onlineFlag;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
            public String payTechFilter;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String addDataField47;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
            public String addDataField48;
        };

        [Serializable]
        public struct PaymentResponse
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
