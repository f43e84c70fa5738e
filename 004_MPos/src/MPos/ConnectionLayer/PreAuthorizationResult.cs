/*
 * Carries the details of a pre-authorization outcome: amount, card data, acquirer and merchant
 * identifiers, messages, codes and receipt data. Each field has a plain setter and getter with no
 * checks, so whatever fills the result decides every value, and a consumer reads back exactly what
 * was stored. getOperationType reports OPERATION_TYPE_PRE_AUTHORIZATION so code holding a
 * TransactionResult can tell this subtype apart.
 */
namespace MPos.ConnectionLayer
{
    public class PreAuthorizationResult : TransactionResult
    {
        /// <summary>
        /// amount and optype are ints that default to 0, so reading 0 does not show whether the
        /// setter ran; the string fields default to null.
        /// </summary>
        private int amount;
        private string pan;
        /// <summary>
        /// cardType and technologyType hold each enum's zero value until their setters are called.
        /// </summary>
        private CardTypeCode cardType;
        private TechnologyTypeCode technologyType;
        private string acquirerId;
        private string acquirerName;
        private string approvalCode;
        private string merchantId;
        private string posMessage;
        private string emvApplicationId;
        private int optype;
        private string preauth_code;
        private string addData;
        /// <summary>
        /// Holds whatever setReceiptExtendedData passed, with no check made on it.
        /// </summary>
        private ReceiptExtendedData receiptExtendedData;

        public override OperationType getOperationType()
        {
            return OperationType.OPERATION_TYPE_PRE_AUTHORIZATION;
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

        /// <summary>
        /// optype is stored as a raw int, not as an OperationType, and nothing here ties it to the
        /// value getOperationType returns.
        /// </summary>
        public void setOptype(int optype)
        {
            this.optype = optype;
        }

        public void setPreauth_code(string preauth_code)
        {
            this.preauth_code = preauth_code;
        }

        public void setAddData(string addData)
        {
            this.addData = addData;
        }

        public void setReceiptExtendedData(ReceiptExtendedData receiptExtendedData)
        {
            this.receiptExtendedData = receiptExtendedData;
        }

        /// <summary>
        /// The getters only read fields and never change state; any field never set returns its
        /// language default.
        /// </summary>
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

        public int getOptype()
        {
            return optype;
        }

        public string getPreauth_code()
        {
            return preauth_code;
        }

        public string getAddData()
        {
            return addData;
        }

        public ReceiptExtendedData getReceiptExtendedData()
        {
            return receiptExtendedData;
        }
    }

}
