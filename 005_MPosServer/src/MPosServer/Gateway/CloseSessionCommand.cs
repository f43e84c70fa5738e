/*
 * Reads the terminal id from a close-session block and asks the MobilePosAdapter singleton to
 * close that session. The reply only acknowledges that the request was dispatched.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Closes the session of a terminal id. The outcome is fetched later with
    /// GetCloseSessionResultCommand.
    /// </summary>
    public class CloseSessionCommand : Command
    {
        [Serializable]
        public struct CloseSessionCommandStruct
        {
            public CommandStruct commandBase;

            /// <summary>
            /// SizeConst 9 includes the terminator, leaving room for at most 8 characters of
            /// terminal id.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;
        }

        [Serializable]
        public struct CloseSessionResponse
        {
            public ResponseStruct response;
            public int result;
        }

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_CLOSESESSION)
            {
                return false;
            }

            // Checked against the full struct size, header included, so fromBytes never reads
            // beyond the end of the block.
            if (command == null || command.Length < Marshal.SizeOf(typeof(CloseSessionCommandStruct)))
            {
                return false;
            }

            CloseSessionCommandStruct closeSessionCommand = fromBytes<CloseSessionCommandStruct>(command);
            // The id is passed as it was read from the block, with no check that it names a known
            // terminal.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().closeSession(closeSessionCommand.terminalId);
            return true;
        }

        public override byte[] getResponse()
        {
            CloseSessionResponse closeSessionResponse = new CloseSessionResponse();
            closeSessionResponse.response.type = 0;
            // Dispatch acknowledgement only.
            closeSessionResponse.result = 1;
            return getBytes(closeSessionResponse);
        }
    }
}
