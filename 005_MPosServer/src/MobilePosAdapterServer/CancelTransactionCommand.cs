/*
 * Cancels the current transaction. run matches the header type and calls cancelTransaction on the
 * adapter. getResponse returns the same acknowledgement every time, since nothing from run is
 * stored.
 */
using System;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace MobilePosAdapterServer
{
    class CancelTransactionCommand : Command
    {
        public override byte[] getResponse()
        {
            CancelTransactionResponse response = new CancelTransactionResponse();
            response.response.type = 0;
            response.result = 1;

            return getBytes(response);
        }

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_CANCELTRANSACTION)
            {
                return false;
            }
            // Only the header is used, so any extra bytes in the block are ignored.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().cancelTransaction();
            return true;
        }

        [Serializable]
        public struct CancelTransactionResponse
        {
            public ResponseStruct response;

            public int result;

        }
    }
}
