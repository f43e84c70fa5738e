/*
 * Shuts down the adapter when a shutdown request arrives. run only matches the header type before
 * calling shutdown. The reply built by getResponse carries the same fixed values regardless of the
 * outcome.
 */
using System;
using System.Net.Sockets;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class ShutdownCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_SHUTDOWN)
            {
                return false;
            }
            // Any bytes after the header are ignored.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().shutdown();
            return true;
        }

        public override byte[] getResponse()
        {
            ShutdownResponse shutdownResponse = new ShutdownResponse();
            shutdownResponse.response.type = 0;
            shutdownResponse.result = 1;
            return getBytes(shutdownResponse);
        }

        [Serializable]
        public struct ShutdownResponse
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
