/*
 * A TransactionResult that carries the acquirer data as one string and reports OPERATION_TYPE_DLL
 * as its operation type. ConnectionLayerService stores the plugin's returned instance in dllResult
 * for getDllResult.
 */
using System;

namespace MPos.ConnectionLayer
{
    public class DllResult : TransactionResult
    {
        /// <summary>
        /// String of Acquirer as in XML format
        /// </summary>
        private String acquirerData;

        public void setAcquirer(String acquirerList)
        {
            this.acquirerData = acquirerList;
        }

        public String getAcquirer()
        {
            return acquirerData;
        }

        public override OperationType getOperationType()
        {
            return OperationType.OPERATION_TYPE_DLL;
        }
    }
}
