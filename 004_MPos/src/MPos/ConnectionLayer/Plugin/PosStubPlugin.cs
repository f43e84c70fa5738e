/*
 * Answers every PosPlugin call with fixed values instead of talking to a terminal. Operations such
 * as dll, payment, preAuthorization, closeSession and totalsSession set posStatus to in-progress,
 * block the calling thread in sleep, set it back to operative and return a result filled with
 * constant identifiers. transactionResultCode and transactionDuration are shared between calls, so
 * a value set by one operation carries into later ones. Operations that take an idtrx write
 * lastOperationId to a file, and init reads it back on a background task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace MPos.ConnectionLayer.Plugin
{
    public class PosStubPlugin : PosPlugin
    {
        /// <summary>
        /// This is a relative file name, so System.IO.File resolves it against the process's
        /// current directory.
        /// </summary>
        private const String PERSISTENT_DATA_FILENAME = "PosStubData";

        /// <summary>
        /// Shared result code. dll, closeSession, onCustomizedPaymentStopped and a payment or
        /// preAuthorization of amount 1 set it to performed, and onCustomizedPaymentStarted resets
        /// it to none. Other payments reuse whatever it already holds.
        /// </summary>
        private TransactionResultCode transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_NONE;
        /// <summary>
        /// Only dll and closeSession store into this field; payment, preAuthorization and
        /// totalsSession leave it unchanged.
        /// </summary>
        private TransactionResult lastTransactionResult;
        /// <summary>
        /// Each operation passes this to sleep. dll and closeSession set it to 5000, an amount-1
        /// payment or preAuthorization sets it to 5, and totalsSession uses whatever was set last.
        /// </summary>
        private int transactionDuration = 5000;
        private String lastOperationId;
        private int lastAmount;
        private Logger logger = new Logger("ConnectionLayer:PosStubPlugin");
        private PosStatus posStatus = new PosStatus();

        /// <summary>
        /// The POS starts disconnected until connectPos is called.
        /// </summary>
        public PosStubPlugin()
        {
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_DISCONNECTED);
        }

        /// <summary>
        /// retrievePersistentState is async void, so init returns before the file is read and
        /// lastOperationId can still hold its old value right afterwards.
        /// </summary>
        public void init()
        {
            logger.info("init");
            retrievePersistentState();
        }

        public void setPosStreamServer(StreamServer streamServer)
        {

        }

        /// <summary>
        /// Blocks the caller in sleep, then reports operative and success whatever deviceIdentifier
        /// is.
        /// </summary>
        public Boolean connectPos(DeviceIdentifier deviceIdentifier)
        {
            sleep(3000);
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);
            return true;
        }

        public ConnectionErrorCode getConnectionErrorCode()
        {
            return ConnectionErrorCode.CONNECTION_ERROR_SERVICE_NONE;
        }

        /// <summary>
        /// Only the status changes; no other field is reset.
        /// </summary>
        public void disconnectPos()
        {
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_DISCONNECTED);
        }

        public ReversalResult reverseReactivePayment(String terminalId, String paymentIdTrx, String idtrx, String AIIC, String amount, String autCode, String cardPAN, String date, String preAuthCode, String stan, String time, String field47, String field48)
        {
            return new ReversalResult();
        }

        public String getPosSoftwareVersion()
        {
            return "";
        }

        public PosSwUpdateInfo getSwUpdateInfo()
        {
            return new PosSwUpdateInfo();
        }

        public PosInfo getPosInfo()
        {
            return new PosInfo();
        }

        public PosStatus getPosStatus()
        {
            return posStatus;
        }

        public Boolean isServiceOperationReceiptPresent()
        {
            return false;
        }

        public ServiceOperationReceipt getServiceOperationReceipt()
        {
            return null;
        }

        /// <summary>
        /// These fixed ids match the values put into most of the results below.
        /// </summary>
        public String getPosId()
        {
            return "123456";
        }

        public String getTerminalId()
        {
            return "12345678";
        }

        public void showPosMenu()
        {
            /*  not implemented   */
        }

        public TransactionResult getLastTransactionResult()
        {
            return lastTransactionResult;
        }

        /// <summary>
        /// Records idtrx and saves it before blocking, so the file holds the new id while the
        /// operation runs.
        /// </summary>
        public DllResult dll(String terminalId, BankHost bankHost, String idtrx, String tidFlags)
        {

            transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_PERFORMED;
            transactionDuration = 5000;

            lastOperationId = idtrx;

            // Fire-and-forget: the write runs on a task and reads lastOperationId when the task
            // runs, not when it is called.
            savePersistentState();

            // getPosStatus returns this same PosStatus object, so another thread polling it sees
            // in-progress during the block.
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS);
            sleep(transactionDuration);
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);

            DllResult dllResult = new DllResult();
            dllResult.setPosId("123456");
            // Unlike the other results, this terminal id echoes the caller's argument.
            dllResult.setTerminalId(terminalId);
            dllResult.setTransactionId("1");
            dllResult.setTransactionResult(transactionResultCode);
            dllResult.setTransactionDate("20130821");
            dllResult.setTransactionTime("1500");
            dllResult.setStan("000001");

            lastTransactionResult = dllResult;

            return dllResult;
        }

        public global::MobilePosAdapter.PosWifiOpReqResult posWifiOpReq(int opOptions, global::MobilePosAdapter.PosWifiAPconn posWifiAPconn) 
        {
            return null;
        }


        /// <summary>
        /// Logs the call and returns an empty result; mask is ignored.
        /// </summary>
        public RebootResult reboot(byte[] mask)
        {
            logger.info("reboot");

            return new RebootResult();
        }

        public PaymentResult payment(String terminalId, int amount, int cashbackAmount, String idtrx, String payTechFilter, String field47AddData, String field48AddData)
        {
            logger.info("payment amount=" + amount + " idtrx=" + idtrx);

            // Amount 1 forces a performed result. For any other amount transactionResultCode keeps
            // its previous value, which stays none until some operation sets it.
            if (amount == 1)
            {
                transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_PERFORMED;
                transactionDuration = 5;
            }

            lastOperationId = idtrx;

            // Kept in a field and copied into the result's amount below.
            lastAmount = amount;

            savePersistentState();

            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS);
            sleep(transactionDuration);
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);

            PaymentResult paymentResult = new PaymentResult();
            paymentResult.setPosId("123456");
            paymentResult.setTerminalId("12345678");
            paymentResult.setTransactionId("1");
            paymentResult.setTransactionResult(transactionResultCode);
            paymentResult.setTransactionDate("20130821");
            paymentResult.setTransactionTime("1500");
            paymentResult.setStan("000001");
            paymentResult.setAmount(lastAmount);
            paymentResult.setPan("************3456");
            paymentResult.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
            paymentResult.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
            paymentResult.setAcquirerId("12345678901");
            paymentResult.setAcquirerName("NOME ACQUIRER   ");
            paymentResult.setApprovalCode("123456");
            paymentResult.setMerchantId("123456789012345");
            paymentResult.setActionCode("000");
            paymentResult.setPosMessage("");



            // The receipt is the same fixed set of 24-character rows with attribute 0 on every
            // call; it does not reflect amount or idtrx.
            Receipt receipt = new Receipt();
            receipt.addReceiptRow(new ReceiptRow("      Gruppo Tecnico    ", 0));
            receipt.addReceiptRow(new ReceiptRow("        Acquirer 1      ", 0));
            receipt.addReceiptRow(new ReceiptRow("       PagoBANCOMAT     ", 0));
            receipt.addReceiptRow(new ReceiptRow("         ACQUISTO       ", 0));
            receipt.addReceiptRow(new ReceiptRow("  Progetto Microcircuito", 0));
            receipt.addReceiptRow(new ReceiptRow("   Piazza del Gesù, 46  ", 0));
            receipt.addReceiptRow(new ReceiptRow("       Roma Italia      ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("Eserc.  1020304050607080", 0));
            receipt.addReceiptRow(new ReceiptRow("A.I.I.C.     12345678910", 0));
            receipt.addReceiptRow(new ReceiptRow("Data 11/10/05  Ora 15:20", 0));
            receipt.addReceiptRow(new ReceiptRow("TML 08100001 STAN 000011", 0));
            receipt.addReceiptRow(new ReceiptRow("Mod. Online     B.C. ICC", 0));
            receipt.addReceiptRow(new ReceiptRow("AUT. 548754             ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("   IMPORTO  € 180,50    ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("   TRANSAZIONE ESEGUITA ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("   ARRIVEDERCI E GRAZIE ", 0));
            receipt.addReceiptRow(new ReceiptRow("     Coda scontrino\t  ", 0));
            paymentResult.setReceipt(receipt);

            return paymentResult;
        }

        /// <summary>
        /// Starts an externally driven payment: clears the result code and marks the POS busy
        /// without blocking. onCustomizedPaymentStopped ends it.
        /// </summary>
        public void onCustomizedPaymentStarted(int amount)
        {
            transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_NONE;

            logger.info("payment amount=" + amount);
            lastAmount = amount;
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS);
        }

        /// <summary>
        /// Completes only a payment that is still in progress, so a second stop, or a stop with no
        /// start, leaves status and result code alone. result is only logged.
        /// </summary>
        public void onCustomizedPaymentStopped(int result)
        {
            if (posStatus.getPosStatusCode() == PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS)
            {
                transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_PERFORMED;
                posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);
            }

            logger.info("payment result=" + result);
        }

        /// <summary>
        /// Returns null, while reverseReactivePayment returns an empty ReversalResult, so callers
        /// must handle both.
        /// </summary>
        public ReversalResult reversePayment(String terminalId, String paymentIdTrx, String idtrx, String field47, String field48)
        {
            return null;
        }


        public PosSoftwareUpdateResult posSoftwareUpdate(String updateKitFilename, String message, uint options, TmsHost tmsHost)
        {
            return null;
        }

        /// <summary>
        /// Sets a performed result, reports congruent totals and stores the result as the last
        /// transaction.
        /// </summary>
        public CloseSessionResult closeSession(String terminalId)
        {
            transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_PERFORMED;
            transactionDuration = 5000;

            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS);
            sleep(transactionDuration);
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);

            CloseSessionResult closeSessionResult = new CloseSessionResult();
            closeSessionResult.setPosId("123456");
            closeSessionResult.setTerminalId("12345678");
            closeSessionResult.setTransactionId("1");
            closeSessionResult.setTransactionResult(transactionResultCode);
            closeSessionResult.setTransactionDate("20130821");
            closeSessionResult.setTransactionTime("1500");
            closeSessionResult.setStan("000001");
            closeSessionResult.setRemoteTotals("0000000000000100");
            closeSessionResult.setResult(CloseSessionResultCode.CLOSE_SESSION_RESULT_SUCCESS_CONGRUENT_TOTALS);

            lastTransactionResult = closeSessionResult;

            return closeSessionResult;
        }

        public Boolean isAsyncUpdateSupported()
        {
            return false;
        }

        public Boolean isPosSoftwareUpdateRunning()
        {
            return false;
        }

        public void pausePosSoftwareUpdate()
        {
        }

        public void resumePosSoftwareUpdate()
        {
        }

        public Boolean isUpdatePaused()
        {
            return false;
        }


        //
        // internal methods
        //
        private void sleep(int milliseconds)
        {
            System.Threading.Thread.Sleep(3000);
        }

        /// <summary>
        /// async void with the exception caught inside the task, so a write failure is only logged
        /// and never reaches the caller.
        /// </summary>
        private async void savePersistentState()
        {
            await Task.Factory.StartNew(() =>
            {
                try
                {
                    System.IO.File.WriteAllText(PERSISTENT_DATA_FILENAME, lastOperationId);
                    logger.info("saved lastOperationId=" + lastOperationId);
                }
                catch (Exception ex)
                {
                    logger.error("error by writing lastOperationId to file: " + ex.Message);
                }
            });
        }

        /// <summary>
        /// Any read failure, including a missing file, leaves lastOperationId null.
        /// </summary>
        private async void retrievePersistentState()
        {
            await Task.Factory.StartNew(() =>
            {
                try
                {
                    lastOperationId = System.IO.File.ReadAllText(PERSISTENT_DATA_FILENAME);
                    logger.info("retrieved lastOperationId=" + lastOperationId);
                }
                catch (Exception)
                {
                    logger.info("lastOperationId not found: set to nul");
                    lastOperationId = null;
                }
            });
        }

        public void cancelTransaction() { }

        /// <summary>
        /// Returns constant values without blocking or changing posStatus; amount and idtrx are
        /// ignored.
        /// </summary>
        public RefundResult refund(String terminalId, int amount, String idtrx)
        {
            RefundResult res = new RefundResult();
            res.setAmount(10);
            res.setPan("123456");
            res.setCardTypeCode(CardTypeCode.CARD_TYPE_CREDIT);
            res.setTechnologyTypeCode(TechnologyTypeCode.TECHNOLOGY_TYPE_NONE);
            res.setAcquirerId("123");
            res.setAcquirerName("abc");
            res.setApprovalCode("123");
            res.setMerchantId("123");
            res.setActionCode("000");
            res.setPosMessage("aaaaaa");
            res.setEmvApplicationId("123456");
            res.setAddData("");
            res.setExtendedTrxId("123");
            return res;
        }

        /// <summary>
        /// Follows the same steps as payment, including the amount-1 rule and saving idtrx, and
        /// attaches the same fixed receipt.
        /// </summary>
        public PreAuthorizationResult preAuthorization(String terminalId, int amount, String idtrx, int optype, String preAuthCode, String addDataField47, String addDataField48)
        {
            if (amount == 1)
            {
                transactionResultCode = TransactionResultCode.RESULT_TRANSACTION_PERFORMED;
                transactionDuration = 5;
            }

            lastOperationId = idtrx;

            lastAmount = amount;

            savePersistentState();

            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS);
            sleep(transactionDuration);
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);

            PreAuthorizationResult preAuthorizationResult = new PreAuthorizationResult();
            preAuthorizationResult.setPosId("123456");
            preAuthorizationResult.setTerminalId("12345678");
            preAuthorizationResult.setTransactionId("1");
            preAuthorizationResult.setTransactionResult(transactionResultCode);
            preAuthorizationResult.setTransactionDate("20130821");
            preAuthorizationResult.setTransactionTime("1500");
            preAuthorizationResult.setStan("000001");
            preAuthorizationResult.setAmount(lastAmount);
            preAuthorizationResult.setPan("************3456");
            preAuthorizationResult.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
            preAuthorizationResult.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
            preAuthorizationResult.setAcquirerId("12345678901");
            preAuthorizationResult.setAcquirerName("NOME ACQUIRER   ");
            preAuthorizationResult.setApprovalCode("123456");
            preAuthorizationResult.setMerchantId("123456789012345");
            preAuthorizationResult.setActionCode("000");
            preAuthorizationResult.setPosMessage("");

            Receipt receipt = new Receipt();
            receipt.addReceiptRow(new ReceiptRow("      Gruppo Tecnico    ", 0));
            receipt.addReceiptRow(new ReceiptRow("        Acquirer 1      ", 0));
            receipt.addReceiptRow(new ReceiptRow("       PagoBANCOMAT     ", 0));
            receipt.addReceiptRow(new ReceiptRow("         ACQUISTO       ", 0));
            receipt.addReceiptRow(new ReceiptRow("  Progetto Microcircuito", 0));
            receipt.addReceiptRow(new ReceiptRow("   Piazza del Gesù, 46  ", 0));
            receipt.addReceiptRow(new ReceiptRow("       Roma Italia      ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("Eserc.  1020304050607080", 0));
            receipt.addReceiptRow(new ReceiptRow("A.I.I.C.     12345678910", 0));
            receipt.addReceiptRow(new ReceiptRow("Data 11/10/05  Ora 15:20", 0));
            receipt.addReceiptRow(new ReceiptRow("TML 08100001 STAN 000011", 0));
            receipt.addReceiptRow(new ReceiptRow("Mod. Online     B.C. ICC", 0));
            receipt.addReceiptRow(new ReceiptRow("AUT. 548754             ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("   IMPORTO  € 180,50    ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("   TRANSAZIONE ESEGUITA ", 0));
            receipt.addReceiptRow(new ReceiptRow("     < riga bianca >    ", 0));
            receipt.addReceiptRow(new ReceiptRow("   ARRIVEDERCI E GRAZIE ", 0));
            receipt.addReceiptRow(new ReceiptRow("     Coda scontrino\t  ", 0));
            preAuthorizationResult.setReceipt(receipt);

            return preAuthorizationResult;
        }

        /// <summary>
        /// Uses the transactionResultCode and transactionDuration left by earlier calls and does
        /// not update lastTransactionResult.
        /// </summary>
        public TotalsResult totalsSession(String terminalId, int optype)
        {
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS);
            sleep(transactionDuration);
            posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_OPERATIVE);

            TotalsResult totalsResult = new TotalsResult();
            totalsResult.setPosId("123456");
            totalsResult.setTerminalId("12345678");
            totalsResult.setTransactionId("1");
            totalsResult.setTransactionResult(transactionResultCode);
            totalsResult.setTransactionDate("20130821");
            totalsResult.setTransactionTime("1500");
            totalsResult.setStan("000001");
            totalsResult.setRemoteTotals("0000000000000100");

            return totalsResult;
        }

        public DataAcquisitionResult DataAcquisition(DataAcquisitionRequest dataAcquisitionRequest)
        {
            return null;
        }

        public CardInteractionResultExt CardInteraction(CardInteractionRequest cardInteractionRequest)
        {
            return null;
        }

        /// <summary>
        /// Always reports ERR_FILE_NOT_FOUND without reading the request.
        /// </summary>
        public SendFileToTerminalResult sendFileToTerminal(FileSendRequest fileSendRequest)
        {
            logger.info("PosStubPlugin:  sendFileToTerminal()");
            return SendFileToTerminalResult.ERR_FILE_NOT_FOUND;
        }

        public void setUserID(String UserID) 
        {
          return ;
        }
        public Int64 getTIDAbilitation(int idx)
        {
          return 0;
        }
        /// <summary>
        /// Returns null rather than an empty list, so callers must check for null.
        /// </summary>
        public List<TidInfo> getTIDsInfo()
        {
            return null;
        }
        public StatusMessageResult getStatusMessageResult() { return null; }
        public void setStatusMessageReceivedFlag(Boolean statusMessageReceivedFlag) { return; }
        public Boolean getStatusMessageReceivedFlag() { return false; }

    }

}
