/*
 * Answers the request for the last service-operation receipt. run checks the header type and saves
 * what the adapter holds. getResponse sends result 1 with the receipt built by
 * ReceiptStructBuilder, or leaves the freshly created struct at its defaults when nothing was
 * saved.
 */
using System;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Returns the last receipt the terminal printed outside an operation of this adapter. result
    /// is 1 with the receipt, or 0 with an empty receipt when none has arrived.
    /// </summary>
    public class GetServiceOperationReceiptCommand : Command
    {
        [Serializable]
        public struct GetServiceOperationReceiptResponse
        {
            public ResponseStruct response;
            /// <summary>
            /// Never set to 0 explicitly: a new struct starts at 0, and only a saved receipt
            /// changes it to 1.
            /// </summary>
            public int result;
            public ReceiptStructBuilder.ReceiptStruct receipt;
        }

        private ServiceOperationReceipt serviceOperationReceipt;

        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSERVICEOPERATIONRECEIPT)
            {
                return false;
            }
            // The receipt is taken at run time; a receipt arriving between run and getResponse is
            // not part of this reply.
            this.serviceOperationReceipt = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getServiceOperationReceipt();
            return true;
        }

        public override byte[] getResponse()
        {
            GetServiceOperationReceiptResponse serviceOperationReceiptResponse = new GetServiceOperationReceiptResponse();
            serviceOperationReceiptResponse.response.type = 0;
            if (this.serviceOperationReceipt != null)
            {
                serviceOperationReceiptResponse.result = 1;
                // Filled by reference directly inside the response struct, so the receipt layout
                // is whatever ReceiptStructBuilder.ReceiptStruct defines.
                ReceiptStructBuilder.buildReceipt(ref serviceOperationReceiptResponse.receipt, this.serviceOperationReceipt);
            }
            return getBytes(serviceOperationReceiptResponse);
        }
    }
}
