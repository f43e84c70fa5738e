/*
 * Asks the adapter to send a file to the terminal. run checks the header type and length, then
 * marshals the request into name, type and owner fields. It wraps those in a FileSendRequest and
 * calls sendFileToTerminal. getResponse always replies with type 0 and result 1.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;
namespace MPosServer.Gateway
{
    public class SendFileRequestToPosCommand : Command
    {

        [Serializable]
        public struct FileSendRequestPacketStruct
        {
            public Byte[] data;
            public Int32 offset;
            public bool isLast;
        }

        [Serializable]
        public struct SendFileRequestToPosStruct
        {
            public Command.CommandStruct commandBase;
            /// <summary>
            /// The name block is 9024 characters, so names of up to 9023 characters fit. This block
            /// makes up most of the struct size that run checks against.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9024)]
            public string fileName;
            /// <summary>
            /// FileType is an enum, so it is marshalled as its underlying integer.
            /// </summary>
            public FileType fileType;
            /// <summary>
            /// The owner holds up to 60 characters.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 61)]
            public string fileOwner;
        }

        [Serializable]
        public struct SendFileRequestToPosResponse
        {
            public Command.ResponseStruct response;
            public Int32 result;
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_SENDFILEREQUESTTOPOS)
                return false;

            if (command == null || command.Length < Marshal.SizeOf(typeof(SendFileRequestToPosStruct)))
                return false;

            GCHandle handle = GCHandle.Alloc(command, GCHandleType.Pinned);

            SendFileRequestToPosStruct cs = (SendFileRequestToPosStruct)Marshal.PtrToStructure(
                                            handle.AddrOfPinnedObject(), typeof(SendFileRequestToPosStruct));
            handle.Free();
            // Each call builds a new FileSendRequest, and this command keeps nothing about the
            // file.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().sendFileToTerminal(new FileSendRequest(cs.fileName, cs.fileType, cs.fileOwner));
            return true;
        }

        public override byte[] getResponse()
        {
            SendFileRequestToPosResponse response = new SendFileRequestToPosResponse();
            response.response.type = 0;
            response.result = 1;
            return getBytes(response);
        }
    }
}
