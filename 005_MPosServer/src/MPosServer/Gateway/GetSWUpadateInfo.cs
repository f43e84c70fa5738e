using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Reports the progress of a terminal software update: kit size, bytes sent and whether it is
    /// still running. Before any update information exists the reply is all zeros.
    /// </summary>
    public class GetSWUpadateInfo : Command
    {
        [Serializable]
        public struct GetSWUpdateInfoResponse
        {
            public ResponseStruct response;
            public int filesize;
            public int running;
            public int sendsize;
        }

        private PosSwUpdateInfo swUpdateInfo;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREUPDATEINFO)
            {
                return false;
            }
            this.swUpdateInfo = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getSwUpdateInfo();
            return true;
        }

        public override byte[] getResponse()
        {
            GetSWUpdateInfoResponse swUpdateInfoResponse = new GetSWUpdateInfoResponse();
            swUpdateInfoResponse.response.type = 0;
            if (this.swUpdateInfo != null)
            {
                swUpdateInfoResponse.filesize = this.swUpdateInfo.getFilesize();
                // The client reads a 32-bit int, so the flag is mapped to 1 or 0.
                swUpdateInfoResponse.running = (this.swUpdateInfo.isRunning() ? 1 : 0);
                swUpdateInfoResponse.sendsize = this.swUpdateInfo.getSendsize();
            }
            return getBytes(swUpdateInfoResponse);
        }
    }
}
