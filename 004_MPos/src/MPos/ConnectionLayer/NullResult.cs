/*
 * Supplies a TransactionResult whose operation type is OPERATION_TYPE_NONE, adding nothing else.
 */
namespace MPos.ConnectionLayer
{
    public class NullResult : TransactionResult
    {
        public NullResult()
        {
        }

        public override OperationType getOperationType()
        {
            return OperationType.OPERATION_TYPE_NONE;
        }
    }
}
