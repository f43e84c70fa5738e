/*
 * Starts a software update on the POS from an update kit file. run checks the header type and
 * buffer length, marshals the request bytes into a struct, and passes the kit filename, message
 * and update option to the adapter. The reply does not reflect the outcome: getResponse always
 * returns type 0 and result 1.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
namespace MPosServer.Gateway
{
    class PosSoftwareUpdateCommandPDM: Command
    {
        [Serializable]
        public struct PosSoftwareUpdateCommandStructPDM
        {
            public Command.CommandStruct commandBase;
            /// <summary>
            /// The path holds up to 512 characters, and msgToShow below holds up to 28.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 513)]
            public string updateKitFilename;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 29)]
            public string msgToShow;
            public uint updateOpt;
        }

        [Serializable]
        public struct PosSoftwareUpdateCommandResponse
        {
            public Command.ResponseStruct response;
            public Int32 result;
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSSOFTWAREUPDATEPDM)
                return false;

            // Rejects a null buffer or one shorter than the struct, since PtrToStructure reads
            // Marshal.SizeOf bytes from it.
            if (command == null || command.Length < Marshal.SizeOf(typeof(PosSoftwareUpdateCommandStructPDM)))
                return false;

            // Pinning keeps the array at a fixed address while PtrToStructure reads it. The handle
            // is freed once the struct has been copied out.
            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            PosSoftwareUpdateCommandStructPDM cs = (PosSoftwareUpdateCommandStructPDM)Marshal.PtrToStructure(
                                            handle.AddrOfPinnedObject(), typeof(PosSoftwareUpdateCommandStructPDM));
            handle.Free();

            MPos.ConnectionLayer.MobilePosAdapter.getInstance().posSoftwareUpdatePDM(cs.updateKitFilename, cs.msgToShow, cs.updateOpt);
            return true;
        }

        public override byte[] getResponse()
        {
            PosSoftwareUpdateCommandResponse response = new PosSoftwareUpdateCommandResponse();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);

        }
    }
}
