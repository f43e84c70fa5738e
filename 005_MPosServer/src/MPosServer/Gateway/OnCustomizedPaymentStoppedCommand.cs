/*
 * Passes a customised-payment-stopped notice, carrying a result code, to the shared adapter. run
 * rejects other command types and packets shorter than the struct, maps the bytes from offset zero
 * with the header included, and forwards the code. getResponse always serialises the same reply.
 */
using System;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    public class OnCustomizedPaymentStoppedCommand : Command
    {
        [Serializable]
        public struct OnCustomizedPaymentStoppedCommandStruct
        {
            public CommandStruct commandBase;
            /// <summary>
            /// This is the caller's result, distinct from the reply's own result field below.
            /// </summary>
            public int result;
        }

        [Serializable]
        public struct OnCustomizedPaymentStoppedResponseStruct
        {
            public ResponseStruct response;
            public int result;
        }
        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_ONCUSTOMIZEDPAYMENTSTOPPED)
            {
                return false;
            }

            // The size test guards PtrToStructure: a null or short array is refused rather than
            // read past its end.
            if (command == null || command.Length < Marshal.SizeOf(typeof(OnCustomizedPaymentStoppedCommandStruct)))
            {
                return false;
            }

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            OnCustomizedPaymentStoppedCommandStruct onCustomizedPaymentStoppedCommand = (OnCustomizedPaymentStoppedCommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(OnCustomizedPaymentStoppedCommandStruct));
            handle.Free();
                       
            // Only this value is passed on; the header's other fields are not used here.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().onCustomizedPaymentStopped(onCustomizedPaymentStoppedCommand.result);

            return true;
        }

        public override byte[] getResponse()
        {
            OnCustomizedPaymentStoppedResponseStruct posCustomizedPaymentStoppedResponse = new OnCustomizedPaymentStoppedResponseStruct();

            posCustomizedPaymentStoppedResponse.response.type = 0;
            posCustomizedPaymentStoppedResponse.result = 1;

            return getBytes(posCustomizedPaymentStoppedResponse);
        }
    }
}
