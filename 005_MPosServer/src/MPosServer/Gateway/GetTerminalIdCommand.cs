/*
 * Answers the terminal-id request. run checks the header type and stores the id the adapter
 * reports; getResponse sends it in a 9-character field after the response header.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the terminal id (TID, 8 characters) of the connected terminal.
    /// </summary>
    public class GetTerminalIdCommand : Command
    {
        [Serializable]
        public struct GetTerminalIdResponse
        {
            public ResponseStruct response;

            /// <summary>
            /// 9 characters including the terminator leave room for exactly the 8 characters of a
            /// TID; a longer id would be cut to 8 when marshaled.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 9)]
            public String terminalId;
        }

        private string terminalId;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTERMINALID)
            {
                return false;
            }
            // Read once per request here; getResponse only repeats the stored value.
            this.terminalId = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getTerminalId();
            return true;
        }

        public override byte[] getResponse()
        {
            GetTerminalIdResponse terminalIdResponse = new GetTerminalIdResponse();
            terminalIdResponse.response.type = 0;
            terminalIdResponse.terminalId = this.terminalId;
            return getBytes(terminalIdResponse);
        }
    }
}
