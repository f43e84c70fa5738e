/*
 * Answers the request for the connection layer's own version, the counterpart of the terminal
 * version command. run checks the header type and saves the adapter's getSoftwareVersion value;
 * getResponse packs it into a fixed 65-character field after the response header.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the software version of the connection layer itself.
    /// </summary>
    public class GetSoftwareVersionCommand : Command
    {
        [Serializable]
        public struct GetSoftwareVersionResponse
        {
            public ResponseStruct response;

            /// <summary>
            /// With ByValTStr the terminator takes one of the 65 characters, leaving at most 64 for
            /// the version text.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 65)]
            public String softwareVersion;
        }

        private string softwareVersion;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREVERSION)
            {
                return false;
            }
            // Saved in run so that getResponse only packs it; getResponse without a successful run
            // sends whatever was saved before, or null.
            this.softwareVersion = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getSoftwareVersion();
            return true;
        }

        public override byte[] getResponse()
        {
            GetSoftwareVersionResponse softwareVersionResponse = new GetSoftwareVersionResponse();
            softwareVersionResponse.response.type = 0;
            softwareVersionResponse.softwareVersion = this.softwareVersion;
            return getBytes(softwareVersionResponse);
        }
    }
}
