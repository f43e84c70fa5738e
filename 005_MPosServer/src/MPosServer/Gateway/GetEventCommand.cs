/*
 * Polls the shared adapter for its pending event in run and reports it as an integer in
 * getResponse. The event is held in a field between the calls, so getResponse repeats the last
 * value read until another accepted run replaces it.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class GetEventCommand : Command
    {
        [Serializable]
        public struct GetEventCommandResponse
        {
            public ResponseStruct response;
            public int result;
        }

        private MobilePosAdapterEvent result;

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT)
            {
                return false;
            }

            result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getEvent();

            return true;
        }

        public override byte[] getResponse()
        {
            GetEventCommandResponse posGetEventCommandResponse = new GetEventCommandResponse();

            posGetEventCommandResponse.response.type = 0;
            posGetEventCommandResponse.result = (int)result;

            return getBytes(posGetEventCommandResponse);
        }
    }
}
