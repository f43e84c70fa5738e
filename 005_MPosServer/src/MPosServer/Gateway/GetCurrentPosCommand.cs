using System;
using MPos.ConnectionLayer;
using System.Runtime.InteropServices;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Reports the device type of the terminal the adapter currently uses.
    /// </summary>
    class GetCurrentPosCommand : Command
    {
        [Serializable]
        public struct GetCurrentPosResponse
        {
            public ResponseStruct response;
            public int currentPos;
        }

        private DeviceIdentifier currentPos;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != (int)CommandType.GET_CURRENT_POS)
            {
                return false;
            }

            // Only a header length is required; the decoded header is not used further.
            if (command == null || command.Length < Marshal.SizeOf(typeof(CommandStruct)))
            {
                return false;
            }

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);
            CommandStruct requestCommand = (CommandStruct)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(CommandStruct));
            handle.Free();

            currentPos = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getCurrentPos();

            return true;
        }

        /// <summary>
        /// currentPos is null until run succeeds, so this must follow a successful run.
        /// </summary>
        public override byte[] getResponse()
        {
            GetCurrentPosResponse posGetCurrentPosResponse = new GetCurrentPosResponse();
            
            posGetCurrentPosResponse.response.type = (int)CommandType.NO_INTERNT_COMMAND;
            posGetCurrentPosResponse.currentPos = (int)currentPos.getDeviceType();
            
            return getBytes(posGetCurrentPosResponse);
        }
    }
}
