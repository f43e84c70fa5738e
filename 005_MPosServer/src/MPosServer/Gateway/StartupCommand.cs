/*
 * Starts the adapter when a startup request arrives. run matches the header type and calls
 * startup, and getResponse then returns a fixed acknowledgement.
 */
using System;
using System.Net.Sockets;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class StartupCommand : Command
    {
     
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_STARTUP) 
            {
                return false;    
            }
            // The request body is not read, so no length check comes before this call.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().startup();
            return true;
        }

        public override byte[] getResponse()
        {
            StartupResponse startupResponse = new StartupResponse();
            startupResponse.response.type = 0;
            startupResponse.result = 1;
            return getBytes(startupResponse);
        }

        [Serializable]
        public struct StartupResponse
        {
            public ResponseStruct response;

            public int result;
        }

    }

}
