/*
 * run only stores the PosSoftwareUpdateResult that the MobilePosAdapter singleton returns.
 * getResponse converts its result code to an int after a type-0 header. The result is read when
 * run is called, so getResponse reports the state as of that run, not any later update.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the outcome of the last terminal software update as its PosSoftwareUpdateResultCode
    /// value, or 0 when no update has completed yet.
    /// </summary>
    public class GetPosSoftwareUpdateResultCommand : Command
    {
        [Serializable]
        public struct GetPosSoftwareUpdateResultResponse
        {
            public ResponseStruct response;
            public int result;
        }

        private PosSoftwareUpdateResult posSoftwareUpdateResult;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREUPDATERESULT)
            {
                return false;
            }
            // May be null when no update has completed; getResponse checks for that case.
            this.posSoftwareUpdateResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getPosSoftwareUpdateResult();
            return true;
        }

        public override byte[] getResponse()
        {
            GetPosSoftwareUpdateResultResponse posSoftwareUpdateResultResponse = new GetPosSoftwareUpdateResultResponse();
            posSoftwareUpdateResultResponse.response.type = 0;
            if (this.posSoftwareUpdateResult != null)
            {
                // The enum goes out as its underlying int value.
                posSoftwareUpdateResultResponse.result = (int)this.posSoftwareUpdateResult.getResult();
            }
            return getBytes(posSoftwareUpdateResultResponse);
        }
    }
}
