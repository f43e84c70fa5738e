/*
 * Opens the POS menu on request. run matches the header type and calls showPosMenu on the adapter
 * without reading any further bytes, and getResponse returns a fixed acknowledgement.
 */
using System;
using System.Net.Sockets;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class ShowPosMenuCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_SHOWPOSMENU)
            {
                return false;
            }

            // No length check is needed because only the header is used.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().showPosMenu();
            return true;
        }

        public override byte[] getResponse()
        {
            ShowPosMenuResponse showPosMenuResponse = new ShowPosMenuResponse();
            showPosMenuResponse.response.type = 0;
            showPosMenuResponse.result = 1;
            return getBytes(showPosMenuResponse);
        }

        [Serializable]
        public struct ShowPosMenuResponse
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
