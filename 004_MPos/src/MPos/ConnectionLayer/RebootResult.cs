namespace MPos.ConnectionLayer
{
    /// <summary>
    /// Result of a terminal reboot request.
    /// </summary>
    public class RebootResult : TransactionResult
    {
        public override OperationType getOperationType()
        {
            return OperationType.OPERATION_TYPE_REBOOT;
        }
    }
}
