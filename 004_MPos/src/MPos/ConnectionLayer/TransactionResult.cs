/*
 * Abstract base for transaction outcomes. It holds the common identifiers, result code, date,
 * time, STAN, action code and an optional receipt, while subclasses supply the operation type.
 * Accessors store and return values unchanged.
 */
namespace MPos.ConnectionLayer
{
	public abstract class TransactionResult
	{

		protected string posId;
		protected string terminalId;
		/// <summary>
		/// Starts as an empty string, as transactionId does, while the other strings start as null.
		/// </summary>
		protected string sflagsTid_9F8612 = "";	
		protected string transactionId = "";
		protected TransactionResultCode transactionResultCode;
		protected string transactionDate;  /** format YYYYMMDD */
		protected string transactionTime;  /** format HHMMSS   */
		protected string stan;
		/// <summary>
		/// Private, unlike its siblings, so subclasses reach it only through setActionCode and
		/// getActionCode.
		/// </summary>
		private string actionCode;
		/// <summary>
		/// Null means no receipt, which is exactly what isReceiptPresent checks.
		/// </summary>
		protected Receipt receipt;

		/// <summary>
		/// Each subclass returns a fixed constant that identifies its kind of result.
		/// </summary>
		public abstract OperationType getOperationType();

		public void setPosId(string posId)
		{
			this.posId = posId;
		}

		public void setTerminalId(string terminalId)
		{
			this.terminalId = terminalId;
		}

		public void setSflagsTid_9F8612(string sflagsTid_9F8612)
		{
			this.sflagsTid_9F8612 = sflagsTid_9F8612;
		}

		public void setTransactionId(string transactionId)
		{
			this.transactionId = transactionId;
		}

		public void setTransactionResult(TransactionResultCode transactionResult)
		{
			this.transactionResultCode = transactionResult;
		}

		/// <summary>
		/// Stored as given; the YYYYMMDD and HHMMSS formats noted on the fields are not checked
		/// here.
		/// </summary>
		public void setTransactionDate(string transactionDate)
		{
			this.transactionDate = transactionDate;
		}

		public void setTransactionTime(string transactionTime)
		{
			this.transactionTime = transactionTime;
		}

		public void setStan(string stan)
		{
			this.stan = stan;
		}

		public void setReceipt(Receipt receipt)
		{
			this.receipt = receipt;
		}

		public string getPosId()
		{
			return posId;
		}

		public string getTerminalId()
		{
			return terminalId;
		}

		public string getSflagsTid_9F8612()
		{
			return sflagsTid_9F8612;
		}

		public string getTransactionId()
		{
			return transactionId;
		}

		public TransactionResultCode getTransactionResult()
		{
			return transactionResultCode;
		}

		public string getTransactionDate()
		{
			return transactionDate;
		}

		public string getTransactionTime()
		{
			return transactionTime;
		}

		public string getStan()
		{
			return stan;
		}

		public Receipt getReceipt()
		{
			return receipt;
		}

		public bool isReceiptPresent()
		{
			return receipt != null;
		}

		public void setActionCode(string actionCode)
		{
			this.actionCode = actionCode;
		}

		public string getActionCode()
		{
			return actionCode;
		}
	}
}
