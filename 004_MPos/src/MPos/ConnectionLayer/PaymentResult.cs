/*
 * Holds the outcome of a payment transaction as plain fields on top of the common
 * TransactionResult data, and reports payment as its operation type. Nothing is validated or
 * derived: each setter stores its argument as given and each getter returns it unchanged. Fields
 * that are never set keep their defaults: zero for the integers, null for the strings and the
 * receipt extended data, and the zero enum value for card and technology type.
 */
namespace MPos.ConnectionLayer
{
	public class PaymentResult : TransactionResult
	{
		/// <summary>
		/// Kept as the int passed in; this class does no unit conversion or range check.
		/// </summary>
		private int amount;
		/// <summary>
		/// Stored separately from amount; the two are never added together or checked against each
		/// other here.
		/// </summary>
		private int cashbackAmount;
		private string pan;
		private CardTypeCode cardType;
		private TechnologyTypeCode technologyType;
		private string acquirerId;
		private string acquirerName;
		private string approvalCode;
		private string merchantId;
		private string posMessage;
		private string emvApplicationId;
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
		/// Constant for this subclass, so a TransactionResult reference can be identified as a
		/// payment by this value alone.
		/// </summary>
		public override OperationType getOperationType()
		{
			return OperationType.OPERATION_TYPE_PAYMENT;
		}

		public void setAmount(int amount)
		{
			this.amount = amount;
		}

		public void setCashbackAmount(int cashbackAmount)
		{
			this.cashbackAmount = cashbackAmount;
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

		public void setApprovalCode(string approvalCode)
		{
			this.approvalCode = approvalCode;
		}

		public void setMerchantId(string merchantId)
		{
			this.merchantId = merchantId;
		}

		public void setPosMessage(string posMessage)
		{
			this.posMessage = posMessage;
		}

		public void setEmvApplicationId(string emvApplicationId)
		{
			this.emvApplicationId = emvApplicationId;
		}

		public void setReceiptExtendedData(ReceiptExtendedData receiptExtendedData)
		{
			this.receiptExtendedData = receiptExtendedData;
		}

		public int getAmount()
		{
			return amount;
		}

		public int getCashbackAmount()
		{
			return cashbackAmount;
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

		public string getApprovalCode()
		{
			return approvalCode;
		}

		public string getMerchantId()
		{
			return merchantId;
		}

		public string getPosMessage()
		{
			return posMessage;
		}

		public string getEmvApplicationId()
		{
			return emvApplicationId;
		}

		public ReceiptExtendedData getReceiptExtendedData() 
		{
			return receiptExtendedData;
		}
	}
}
