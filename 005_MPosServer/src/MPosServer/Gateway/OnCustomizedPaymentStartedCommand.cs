/*
 * Forwards a customised-payment-started notice with its amount to the shared adapter. run checks
 * the command type and that the packet covers the whole struct, header included, then copies it
 * out through a pinned handle. getResponse returns a constant reply whatever the adapter call did.
 */
using System;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    public class OnCustomizedPaymentStartedCommand : Command 
    {
        [Serializable]
        public struct OnCustomizedPaymentStartedCommandStruct
        {
            public CommandStruct commandBase;
            /// <summary>
            /// Follows the header directly, so it is the first value after CommandStruct in the
            /// packet.
            /// </summary>
            public int amount;
        }

        [Serializable]
        public struct OnCustomizedPaymentStartedResponseStruct
        {
            public ResponseStruct response;
            public int result;
        }
        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_ONCUSTOMIZEDPAYMENTSTARTED)
            {
                return false;
            }

            if (command == null || command.Length < Marshal.SizeOf(typeof(OnCustomizedPaymentStartedCommandStruct)))
            {
                return false;
            }

            // Pinning keeps the array in place while PtrToStructure copies it; the struct is
            // independent afterwards, so the handle is released immediately.
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            OnCustomizedPaymentStartedCommandStruct onCustomizedPaymentStartedCommand = (OnCustomizedPaymentStartedCommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(OnCustomizedPaymentStartedCommandStruct));
            handle.Free();
                       
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().onCustomizedPaymentStarted(onCustomizedPaymentStartedCommand.amount);

            return true;
        }

        public override byte[] getResponse()
        {
            OnCustomizedPaymentStartedResponseStruct posCustomizedPaymentStartedResponse = new OnCustomizedPaymentStartedResponseStruct();

            posCustomizedPaymentStartedResponse.response.type = 0;
            posCustomizedPaymentStartedResponse.result = 1;

            return getBytes(posCustomizedPaymentStartedResponse);
        }
    }
}
