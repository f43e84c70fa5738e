/*
 * Holds the outcome of a reversal on top of the common TransactionResult data and reports reversal
 * as its operation type. It keeps the amount, card, acquirer, merchant and approval data plus
 * receipt extended data. Unlike the payment result, it has no cashback, POS message or EMV
 * application id. Setters store values unchanged and getters return them, so unset strings stay
 * null and the amount stays zero.
 */
namespace MPos.ConnectionLayer
{
	public class ReversalResult : TransactionResult
	{
		/// <summary>
		/// Stored exactly as passed; it is not negated or checked against the operation being
		/// reversed.
		/// </summary>
		private int amount;
		private string pan;
		private CardTypeCode cardType;
		private TechnologyTypeCode technologyType;
		private string acquirerId;
		private string acquirerName;
		private string merchantId;
		private string approvalCode;
		private string addData;

		private ReceiptExtendedData receiptExtendedData;

		public string getAddData()
		{
			return addData;
		}

		public void setAddData(string addData)
		{
			this.addData = addData;
		}

		/// <summary>
		/// Constant for this subclass, so code holding a TransactionResult can pick out a reversal
		/// by this value.
		/// </summary>
		public override OperationType getOperationType()
		{
			return OperationType.OPERATION_TYPE_REVERSAL;
		}

		public void setAmount(int amount)
		{
			this.amount = amount;
		}

		public void setPan(string pan)
		{
			this.pan = pan;
		}

		public void setCardType(CardTypeCode cardType)
		{
			this.cardType = cardType;
		}

		public void setTechnologyType(TechnologyTypeCode technologyType)
		{
			this.technologyType = technologyType;
		}

		public void setAcquirerId(string acquirerId)
		{
			this.acquirerId = acquirerId;
		}

		public void setAcquirerName(string acquirerName)
		{
			this.acquirerName = acquirerName;
		}

		public void setMerchantId(string merchantId)
		{
			this.merchantId = merchantId;
		}

		public void setReceiptExtendedData(ReceiptExtendedData receiptExtendedData)
		{
			this.receiptExtendedData = receiptExtendedData;
		}

		public string getApprovalCode()
		{
			return approvalCode;
		}

		public void setApprovalCode(string approvalCode)
		{
			this.approvalCode = approvalCode;
		}

		public int getAmount()
		{
			return amount;
		}

		public string getPan()
		{
			return pan;
		}

		public CardTypeCode getCardType()
		{
			return cardType;
		}

		public TechnologyTypeCode getTechnologyType()
		{
			return technologyType;
		}

		public string getAcquirerId()
		{
			return acquirerId;
		}

		public string getAcquirerName()
		{
			return acquirerName;
		}

		public string getMerchantId()
		{
			return merchantId;
		}

		public ReceiptExtendedData getReceiptExtendedData()
		{
			return receiptExtendedData;
		}

	}
}
