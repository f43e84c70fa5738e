/*
 * Asks the MobilePosAdapter singleton for the POS id during run. getResponse marshals that id into
 * a fixed string slot of size 33 after a type-0 header.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the POS id of the connected terminal.
    /// </summary>
    public class GetPosIdCommand : Command
    {
        [Serializable]
        public struct GetPosIdResponse
        {
            public ResponseStruct response;

            /// <summary>
            /// SizeConst includes the terminator, so the reply carries at most 32 characters of the
            /// id.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 33)]
            public String posId;
        }

        private string posId;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSID)
            {
                return false;
            }
            // The command has no payload beyond the header, so the length check in Command.run is
            // the only one it needs.
            this.posId = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getPosId();
            return true;
        }

        public override byte[] getResponse()
        {
            GetPosIdResponse posIdResponse = new GetPosIdResponse();
            posIdResponse.response.type = 0;
            posIdResponse.posId = this.posId;
            return getBytes(posIdResponse);
        }
    }
}
