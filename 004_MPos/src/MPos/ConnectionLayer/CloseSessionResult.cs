/*
 * Holds the outcome of a close-session operation, a result code plus two totals strings, written
 * through setters and read back through getters. getOperationType reports
 * OPERATION_TYPE_CLOSESESSION so code holding a TransactionResult can pick this subtype.
 */
namespace MPos.ConnectionLayer
{
    public class CloseSessionResult : TransactionResult
    {
        /// <summary>
        /// The three fields are set independently, so no setter has to run first; totals strings
        /// never set read back as null.
        /// </summary>
        private CloseSessionResultCode result;
        private string remoteTotals;
        private string localTotals;

        public override OperationType getOperationType()
        {
            return OperationType.OPERATION_TYPE_CLOSESESSION;
        }

        public string getRemoteTotals()
        {
            return remoteTotals;
        }

        public void setRemoteTotals(string remoteTotals)
        {
            this.remoteTotals = remoteTotals;
        }

        public string getLocalTotals()
        {
            return localTotals;
        }

        public void setLocalTotals(string localTotals)
        {
            this.localTotals = localTotals;
        }

        public CloseSessionResultCode getResult()
        {
            return this.result;
        }

        public void setResult(CloseSessionResultCode closeSessionResultCode)
        {
            this.result = closeSessionResultCode;
        }
    }

}
