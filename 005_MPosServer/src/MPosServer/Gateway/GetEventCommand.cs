using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the latest event from the adapter as its integer value.
    /// </summary>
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
            if (commandBase.type != (int)CommandType.GET_EVENT)
            {
                return false;
            }

            result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getEvent();

            return true;
        }

        public override byte[] getResponse()
        {
            GetEventCommandResponse posGetEventCommandResponse = new GetEventCommandResponse();

            posGetEventCommandResponse.response.type = (int)CommandType.NO_INTERNT_COMMAND;
            posGetEventCommandResponse.result = (int)result;

            return getBytes(posGetEventCommandResponse);
        }
    }
}
