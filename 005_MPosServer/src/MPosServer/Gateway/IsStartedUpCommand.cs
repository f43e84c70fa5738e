/*
 * Answers whether the adapter has started. run stores the adapter's isStartedUp value, and
 * getResponse reports it as 1 for true or 0 for false.
 */
using System;
using MPosServer.Gateway;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class IsStartedUpCommand : Command
    {
        /// <summary>
        /// Holds the answer from the latest run. getResponse reads this field, so run must be
        /// called first.
        /// </summary>
        private bool result;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP)
            {
                return false;
            }
            this.result = MPos.ConnectionLayer.MobilePosAdapter.getInstance().isStartedUp();
            return true;
        }

        public override byte[] getResponse()
        {
            IsStartedUpResponse isStartedUpStruct = new IsStartedUpResponse();
            isStartedUpStruct.response.type = 0;
            isStartedUpStruct.result = (this.result ? 1 : 0);
            return getBytes(isStartedUpStruct);
        }

        [Serializable]
        public struct IsStartedUpResponse
        {
            public ResponseStruct response;

            public int result;
        }
    }

}
