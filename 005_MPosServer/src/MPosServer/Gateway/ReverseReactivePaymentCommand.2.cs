using System.Net.Sockets;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Same request shape as ReversePaymentCommand, but under its own type, and it calls
    /// reverseReactivePayment.
    /// </summary>
    public class ReverseReactivePaymentCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_REVERSEREACTIVEPAYMENT)
            {
                return false;
            }

            // Depends on ReversePaymentCommandStruct, so any change to that struct changes this
            // request's layout too.
            if (command == null || command.Length < Marshal.SizeOf(typeof(ReversePaymentCommand.ReversePaymentCommandStruct)))
            {
                return false;
            }

            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            ReversePaymentCommand.ReversePaymentCommandStruct reversePaymentInputBuffer = (ReversePaymentCommand.ReversePaymentCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(ReversePaymentCommand.ReversePaymentCommandStruct));
            gchCommand.Free();

            MobilePosAdapter.getInstance().reverseReactivePayment(
                 reversePaymentInputBuffer.terminalId,
                 reversePaymentInputBuffer.paymentIdTrx,
                 reversePaymentInputBuffer.transactionId,
                 reversePaymentInputBuffer.addDataField47,
                 reversePaymentInputBuffer.addDataField48);

            return true;
        }

        public override byte[] getResponse()
        {
            // The response shape is also shared with ReversePaymentCommand.
            ReversePaymentCommand.ReversePaymentResponse reversePaymentResponse = new ReversePaymentCommand.ReversePaymentResponse();
            reversePaymentResponse.response.type = 0;
            // Dispatch acknowledgement only.
            reversePaymentResponse.result = 1;
            return getBytes(reversePaymentResponse);
        }
    }
}
