/*
 * Asks the adapter which terminal is current and reports its device type as an integer. run stores
 * the adapter's identifier in a field, and getResponse casts its device type to int, so the reply
 * carries that numeric value.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    class GetCurrentPosCommand : Command
    {
        [Serializable]
        public struct GetCurrentPosResponse
        {
            public ResponseStruct response;
            public int currentPos;
        }

        private DeviceIdentifier currentPos;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS)
            {
                return false;
            }

            // Overwritten on each accepted run, even with null; the payload bytes are not read.
            currentPos = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getCurrentPos();

            return true;
        }

        public override byte[] getResponse()
        {
            GetCurrentPosResponse posGetCurrentPosResponse = new GetCurrentPosResponse();
            
            posGetCurrentPosResponse.response.type = 0;
            // -1 while no terminal has been connected.
            posGetCurrentPosResponse.currentPos = currentPos == null ? -1 : (int)currentPos.getDeviceType();
            
            return getBytes(posGetCurrentPosResponse);
        }
    }
}
