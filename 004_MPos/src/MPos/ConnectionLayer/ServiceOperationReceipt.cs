/*
 * Copies another receipt's row references into a new receipt and tags it with the operation type
 * given at construction.
 */
namespace MPos.ConnectionLayer
{
	public class ServiceOperationReceipt : Receipt
	{
		private OperationType operationType;

		public ServiceOperationReceipt(Receipt receipt, OperationType operationType)
		{
			foreach (ReceiptRow row in receipt.getRows())
			{
                addReceiptRow(row);
			}
			this.operationType = operationType;
		}

		public OperationType getOperationType()
		{
			return this.operationType;
		}
	}
}
