/*
 * Answers the request for the terminal's software version. run checks the header type and, on a
 * match, reads the version from the adapter singleton into a field. getResponse then packs that
 * stored value behind the response header, so run must return true before getResponse is called.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the software version reported by the connected terminal.
    /// </summary>
    public class GetPosSoftwareVersionCommand : Command
    {
        [Serializable]
        public struct GetPosSoftwareVersionResponse
        {
            public ResponseStruct response;

            /// <summary>
            /// ByValTStr puts a fixed 65-character field inline with the terminator counted, so at
            /// most 64 characters of the version reach the client.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public String posSoftwareVersion;
        }

        private string posSoftwareVersion;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREVERSION)
            {
                return false;
            }
            // The version is read here, not in getResponse, so the reply carries the value as it
            // was when the request was run.
            this.posSoftwareVersion = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getPosSoftwareVersion();
            return true;
        }

        public override byte[] getResponse()
        {
            GetPosSoftwareVersionResponse posSoftwareVersionResponse = new GetPosSoftwareVersionResponse();
            posSoftwareVersionResponse.response.type = 0;
            posSoftwareVersionResponse.posSoftwareVersion = this.posSoftwareVersion;
            return getBytes(posSoftwareVersionResponse);
        }
    }
}
