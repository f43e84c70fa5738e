/*
 * Forwards a reboot request to the adapter. run checks the header type and buffer length and
 * marshals the bytes into a struct holding a 5-byte reboot mask. It then logs the mask and calls
 * reboot with it. getResponse always replies with type 0 and result 1.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
using MPos.ConnectionLayer.Common;
namespace MPosServer.Gateway
{
    public class RebootCommand : Command
    {

        [Serializable]
        public struct RebootCommandStruct
        {
            public Command.CommandStruct commandBase;
            /// <summary>
            /// The mask is a fixed 5 bytes; any bytes in the buffer beyond the struct size are not
            /// read.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
            public byte[] rebootMask;
        }

        [Serializable]
        public struct RebootResponse
        {
            public Command.ResponseStruct response;
            public int result;
        }

        /// <summary>
        /// Always logs the array length, and logs the bytes as hex only when the adapter's
        /// noLogCardIntercation flag is false.
        /// </summary>
        private void logByteArrayInfo(byte[] byteArray, string name)
        {
            logger.info("4 >>>  logByteArray [" + MobilePosAdapter.StaticStatus.noLogCardIntercation + "] (byte[] byteArray, string name)");
            StringBuilder sb = new StringBuilder();
            sb.Append(name + ": byteArrayLength: " + byteArray.Length);

            // Example: the 5-byte mask gives one line break at index 0 followed by 10 hex
            // characters. A new line starts every 16 bytes.
            if (MobilePosAdapter.StaticStatus.noLogCardIntercation == false)
                for (int i = 0; i < byteArray.Length; i++)
                {
                    if ((i % 16) == 0)
                        sb.Append('\n');
                    // Each byte becomes two characters, high nibble first.
                    sb.Append(Utility.byteToHighNibble(byteArray[i]));
                    sb.Append(Utility.byteToLowNibble(byteArray[i]));
                }

            logger.info(sb.ToString());
        }

          /// <summary>
          /// Log lines carry the "MobilePosAdapter" logger name rather than this class's name.
          /// </summary>
          private Logger logger = new Logger("MobilePosAdapter");

        public override bool run(ref Command.CommandStruct commandBase, byte[] command) 
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_REBOOT)
                return false;

            if (command == null || command.Length < Marshal.SizeOf(typeof(RebootCommandStruct)))
                return false;

             GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            RebootCommandStruct cs = (RebootCommandStruct)Marshal.PtrToStructure(
                                        handle.AddrOfPinnedObject(), typeof(RebootCommandStruct));
            handle.Free();

            // The mask is logged before reboot is called, so it is recorded even if that call
            // throws.
            logByteArrayInfo(cs.rebootMask,"Reboot MASK From client:");

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().reboot(cs.rebootMask);
           return true;
        }

        public override byte[] getResponse() 
        {
            RebootResponse response = new RebootResponse();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);
        
        }
    }
}
