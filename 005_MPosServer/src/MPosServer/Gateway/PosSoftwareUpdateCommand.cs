/*
 * Starts a POS software update from a file name sent in the request. run checks the type and
 * length, copies the bytes into PosSoftwareUpdateCommandStruct and passes updateKitFilename to the
 * adapter. getResponse sends a fixed acknowledgement.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    internal class PosSoftwareUpdateCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSSOFTWAREUPDATE)
            {
                return false;
            }

            // The struct includes a 1025-character name field, so a request must carry that whole
            // field even when the name is short, or it is declined here.
            if (command == null || command.Length < Marshal.SizeOf(typeof(PosSoftwareUpdateCommandStruct)))
            {
                return false;
            }

            // The array is pinned only for the copy into the struct and is released immediately
            // afterwards.
            GCHandle gchCommand = GCHandle.Alloc(command, GCHandleType.Pinned);
            PosSoftwareUpdateCommandStruct posSoftwareUpdateInputBuffer =
                (PosSoftwareUpdateCommandStruct)Marshal.PtrToStructure(gchCommand.AddrOfPinnedObject(), typeof(PosSoftwareUpdateCommandStruct));
            gchCommand.Free();

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().posSoftwareUpdate(
                 posSoftwareUpdateInputBuffer.updateKitFilename);
            return true;
        }
        public override byte[] getResponse()
        {
            PosSoftwareUpdateCommandResponse posSoftwareUpdateCommandResponse = new PosSoftwareUpdateCommandResponse();
            posSoftwareUpdateCommandResponse.response.type = 0;
            posSoftwareUpdateCommandResponse.result = 1;
            return getBytes(posSoftwareUpdateCommandResponse);
        }

        [Serializable]
        public struct PosSoftwareUpdateCommandResponse
        {
            public ResponseStruct response;
            public int result;
        }

        [Serializable]
        public struct PosSoftwareUpdateCommandStruct
        {
            public CommandStruct commandBase;
            /// <summary>
            /// This field has a fixed width of 1025 characters, and its size is part of the length
            /// the check above demands.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 1025)]
            public String updateKitFilename;
        }
    }
}
