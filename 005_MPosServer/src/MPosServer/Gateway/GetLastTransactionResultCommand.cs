/*
 * Loads the adapter's last transaction result into the inherited transactionResult field without
 * calling the base run. The reply comes from the inherited getResponse, and no operation type is
 * checked.
 */
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    class GetLastTransactionResultCommand : GetTransactionResultCommand
    {
        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETLASTTRANSACTIONRESULT)
            {
                return false;
            }

            transactionResult = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getLastTransactionResult();

            return true;
        }
    }
}
