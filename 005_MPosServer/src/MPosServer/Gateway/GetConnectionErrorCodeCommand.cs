/*
 * Reads the adapter's last connection error in run and reports its numeric code in getResponse.
 * The error object is kept in a field between the two calls, so getResponse reflects the most
 * recent accepted run.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    class GetConnectionErrorCodeCommand : Command
    {
        [Serializable]
        public struct GetConnectionErrorCodeResponse
        {
            public ResponseStruct response;
            public int result;
        }

        /// <summary>
        /// Holds the adapter's answer from run until getResponse reads it; it starts as null.
        /// </summary>
        private ConnectionError result;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCONNECTIONERROR)
            {
                return false;
            }

            // Each accepted run overwrites the previous value, even with null; the payload bytes
            // are not read.
            result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getConnectionError();

            return true;
        }

        public override byte[] getResponse()
        {
            GetConnectionErrorCodeResponse posGetConnectionErrorCodeResponse = new GetConnectionErrorCodeResponse();

            posGetConnectionErrorCodeResponse.response.type = 0;
            // 0 (no error) while no connection has failed.
            posGetConnectionErrorCodeResponse.result = result == null ? 0 : (int)result.getConnectionErrorCode();

            return getBytes(posGetConnectionErrorCodeResponse);
        }
    }
}
