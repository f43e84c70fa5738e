/*
 * Holds the outcome of a refund on top of the common TransactionResult data and reports refund as
 * its operation type. Its fields match the payment result, except that there is no cashback amount
 * and there is an extra extended transaction id. The card and technology accessors also carry a
 * Code suffix. Each setter stores its argument unchanged and each getter returns it, so unset
 * fields keep their defaults.
 */
using System;

namespace MPos.ConnectionLayer
{
	public class RefundResult : TransactionResult
	{
		/// <summary>
		/// Stored as the int passed in, with no sign or range check; a refund amount is not negated
		/// here.
		/// </summary>
		private int amount;
		private string pan;
		private CardTypeCode cardTypeCode;
		private TechnologyTypeCode technologyType;
		private string acquirerId;
		private string acquirerName;
		private string approvalCode;
		private string merchantId;
		private string posMessage;
		private string emvApplicationId;

		private string addData;

		/// <summary>
		/// Stays null until setExtendedTrxId is called, unlike the base class transactionId, which
		/// starts as an empty string.
		/// </summary>
		private string extendedTrxId;

		private ReceiptExtendedData receiptExtendedData;

		/// <summary>
		/// Constant for this subclass, so a TransactionResult reference identifies itself as a
		/// refund through this value.
		/// </summary>
		public override OperationType getOperationType()
		{
			return OperationType.OPERATION_TYPE_REFUND;
		}

		public int getAmount()
		{
			return amount;
		}

		public void setAmount(int amount)
		{
			this.amount = amount;
		}

		public string getPan()
		{
			return pan;
		}

		public void setPan(string pan)
		{
			this.pan = pan;
		}

		public CardTypeCode getCardTypeCode()
		{
			return cardTypeCode;
		}

		public void setCardTypeCode(CardTypeCode cardTypeCode)
		{
			this.cardTypeCode = cardTypeCode;
		}

		public TechnologyTypeCode getTechnologyTypeCode()
		{
			return technologyType;
		}

		public void setTechnologyTypeCode(TechnologyTypeCode technologyType)
		{
			this.technologyType = technologyType;
		}

		public string getAcquirerId()
		{
			return acquirerId;
		}

		public void setAcquirerId(string acquirerId)
		{
			this.acquirerId = acquirerId;
		}

		public string getAcquirerName()
		{
			return acquirerName;
		}

		public void setAcquirerName(string acquirerName)
		{
			this.acquirerName = acquirerName;
		}

		public string getApprovalCode()
		{
			return approvalCode;
		}

		public void setApprovalCode(string approvalCode)
		{
			this.approvalCode = approvalCode;
		}

		public string getMerchantId()
		{
			return merchantId;
		}

		public void setMerchantId(String merchantId)
		{
			this.merchantId = merchantId;
		}

		public void setReceiptExtendedData(ReceiptExtendedData receiptExtendedData)
		{
			this.receiptExtendedData = receiptExtendedData;
		}

		public string getPosMessage()
		{
			return posMessage;
		}

		public void setPosMessage(string posMessage)
		{
			this.posMessage = posMessage;
		}

		public string getEmvApplicationId()
		{
			return emvApplicationId;
		}

		public void setEmvApplicationId(string emvApplicationId)
		{
			this.emvApplicationId = emvApplicationId;
		}

		public string getAddData()
		{
			return addData;
		}

		public void setAddData(string addData)
		{
			this.addData = addData;
		}

		public string getExtendedTrxId()
		{
			return extendedTrxId;
		}

		public void setExtendedTrxId(string extendedTrxId)
		{
			this.extendedTrxId = extendedTrxId;
		}

		public ReceiptExtendedData getReceiptExtendedData()
		{
			return receiptExtendedData;
		}
	}
}
