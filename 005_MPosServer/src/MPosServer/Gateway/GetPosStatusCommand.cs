/*
 * Answers the status request in two steps. run checks the header type and saves the adapter's
 * current PosStatusCode; getResponse sends that saved value after the response header.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the terminal status last reported to the adapter, as its PosStatusCode value.
    /// </summary>
    public class GetPosStatusCommand : Command
    {
        [Serializable]
        public struct GetPosStatusResponse
        {
            public ResponseStruct response;
            public int result;
        }

        private PosStatusCode result;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS)
            {
                return false;
            }
            this.result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getPosStatus();
            return true;
        }

        public override byte[] getResponse()
        {
            GetPosStatusResponse posStatusResponse = new GetPosStatusResponse();
            posStatusResponse.response.type = 0;
            // The enum goes out as its underlying int, which is how the test side compares
            // GETPOSSTATUS replies with (int)PosStatusCode values.
            posStatusResponse.result = (int)this.result;
            return getBytes(posStatusResponse);
        }
    }
}
