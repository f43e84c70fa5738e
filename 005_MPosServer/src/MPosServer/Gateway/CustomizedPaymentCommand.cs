/*
 * Decodes a payment request from a raw byte packet and passes its amount and transaction id to the
 * shared mobile POS adapter. run first checks the command type and the packet length, then copies
 * the packet onto CustomizedPaymentCommandStruct. getResponse later returns a fixed reply that
 * does not depend on what run did.
 */
using System;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    public class CustomizedPaymentCommand : Command 
    {
        [Serializable]
        public struct CustomizedPaymentCommandStruct
        {
            public CommandStruct commandBase;
            public int amount;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public String transactionId;
        }

        [Serializable]
        public struct PaymentResponseStruct
        {
            public ResponseStruct response;
            public int result;
        }
        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_CUSTOMIZEDPAYMENT)
            {
                return false;
            }

            // The packet is mapped from offset zero with its header included, so anything shorter
            // than the whole struct is refused before any byte is read.
            if (command == null || command.Length < Marshal.SizeOf(typeof(CustomizedPaymentCommandStruct)))
            {
                return false;
            }

            // Pinning keeps the array in place while PtrToStructure copies it out; the struct is a
            // separate copy, so the handle is freed at once.
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            CustomizedPaymentCommandStruct customizedPaymentCommand = (CustomizedPaymentCommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(CustomizedPaymentCommandStruct));
            handle.Free();
                       
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().payment(customizedPaymentCommand.amount, customizedPaymentCommand.transactionId);

            return true;
        }

        public override byte[] getResponse()
        {
            PaymentResponseStruct posPaymentResponse = new PaymentResponseStruct();

            posPaymentResponse.response.type = 0;
            posPaymentResponse.result = 1;

            return getBytes(posPaymentResponse);
        }
    }
}
