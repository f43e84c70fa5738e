/*
 * Handles the disconnect request. run accepts only the disconnect command type, ignores the
 * payload bytes and tells the shared adapter to drop the POS link; getResponse then serialises a
 * constant reply with result 1, whatever the adapter did.
 */
using System;

namespace MPosServer.Gateway
{
    public class DisconnectCommand : Command
    {
        [Serializable]
        public struct DiscconnectResponse
        {
            public ResponseStruct response;
            public int result;
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {

            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT)
            {
                return false;
            }
  
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().disconnectPos();

            return true;
        }

        public override byte[] getResponse()
        {
            DiscconnectResponse posDisconnectResponse = new DiscconnectResponse();

            posDisconnectResponse.response.type = 0;
            posDisconnectResponse.result = 1;

            return getBytes(posDisconnectResponse);
        }
    }
}
