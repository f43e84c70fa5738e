/*
 * Wraps the ConnectionLayer singleton for a caller that polls. Command methods such as payment,
 * refund or dll log and forward to ConnectionLayer.getInstance(), returning no result. startup
 * hands this adapter to the connection layer. The attribute-marked on... handlers take completion
 * data, store it in a field and then enqueue a MobilePosAdapterEvent. The caller loops on getEvent
 * until the event it waits for appears, then reads the matching getter, such as
 * getTransactionResult after PAYMENTCOMPLETED. Each result field keeps only its latest value.
 */
using MobilePosAdapter;
using MobilePosAdapterServer;
using System;
using System.Collections.Generic;
using System.Linq;

namespace MPos.ConnectionLayer
{
    /// <summary>
    /// A single shared instance, reached through getInstance; the private constructor prevents
    /// construction elsewhere.
    /// </summary>
    public class MobilePosAdapter
    {
        /// <summary>
        /// Created by the first getInstance call and never reset in this class.
        /// </summary>
        private static MobilePosAdapter instance;
        private Logger logger = new Logger("MobilePosAdapter");

        /// <summary>
        /// First-in first-out queue filled by setEvent and drained by getEvent. It has no
        /// deduplication, so two completions of the same kind are queued twice.
        /// </summary>
        private Queue<MobilePosAdapterEvent> eventQueue = new Queue<MobilePosAdapterEvent>();
        /// <summary>
        /// Guards eventQueue. setEvent and getEvent both take it, because Queue&lt;T&gt; is not
        /// thread-safe and enqueue and dequeue can come from different threads.
        /// </summary>
        private object eventstatelock = new Object();

        /// <summary>
        /// Starts as DISCONNECTED, so getPosStatus reports that value until the first
        /// onPosStatusChanged.
        /// </summary>
        private PosStatusCode currentPosStatus = PosStatusCode.POS_STATUS_DISCONNECTED;
        private object posstatuslock = new Object();

        /// <summary>
        /// Shared by eight handlers: payment, reboot, pre-authorization, totals, refund, reversal,
        /// DLL and close session. Each overwrites it, so it holds only the latest of them, of
        /// whatever kind.
        /// </summary>
        private TransactionResult lastTransactionResult = null;
        private object transactionResultLock = new object();

        /// <summary>
        /// Written only by onPosSoftwareUpdateCompleted and kept apart from lastTransactionResult.
        /// It is null until the first update completes.
        /// </summary>
        private PosSoftwareUpdateResult lastPosSoftwareUpdateResult = null;
        private object posSoftwareUpdateResultLock = new object();

        /// <summary>
        /// Last error given to onPosConnectionError. Nothing in this class clears it when a later
        /// connection succeeds.
        /// </summary>
        private ConnectionError connectionError = null;
        private object connectionErrorLock = new object();

        /// <summary>
        /// Set by onServiceOperationReceiptReception; null until the first receipt arrives.
        /// </summary>
        private ServiceOperationReceipt serviceOperationReceipt = null;
        private object serviceOperationReceiptLock = new object();
        
        /// <summary>
        /// Together with statusMessageResult, these hold the latest result of their kind and stay
        /// null until the first matching completion.
        /// </summary>
        private DataAcquisitionResult dataAcquisitionResult = null;
        private CardInteractionResultExt cardInteractionResult = null;
        private PosWifiOpReqResult posWifiOpReqResult = null;

        private StatusMessageResult statusMessageResult = null;

        // create singleton as Instance could be used by different threads
        private MobilePosAdapter() { }

        /// <summary>
        /// Builds the instance on the first call and returns that same instance on every later
        /// call.
        /// </summary>
        public static MobilePosAdapter getInstance()
        {
            if (instance == null)
            {
                instance = new MobilePosAdapter();
            }
            return instance;
        }

        /// <summary>
        /// Only forwards; the adapter keeps no reference to the stream server.
        /// </summary>
        public void setPosStreamServer(StreamServer streamServer)
        {
            ConnectionLayer.getInstance().setPosStreamServer(streamServer);
        }

        /**
         * return next event if available, otherwise return Event::NONE
         */
        public MobilePosAdapterEvent getEvent()
        {
            // Check and Dequeue run under one lock, so they act as one step. The oldest event
            // comes out first and is removed, so each event is returned once.
            lock (eventstatelock)
            {
                if (eventQueue.Count > 0)
                {
                    // Count is logged before Dequeue, so it includes the event being returned:
                    // with one event queued, the log says 1.
                    logger.info("eventQueue.Count  ==  " + eventQueue.Count);
                    return eventQueue.Dequeue();
                }
                else
                    return MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_NONE;
            }
        }

        public PosStatusCode getPosStatus() {
            // Pairs with the lock in setPosStatus.
            lock (posstatuslock)
            {
                return currentPosStatus;
            }
        }

        /// <summary>
        /// Returns the base type. The concrete class depends on which of the eight transaction
        /// handlers stored it last; before any completion it is null.
        /// </summary>
        public TransactionResult getTransactionResult() {
            lock (transactionResultLock)
            {
                return lastTransactionResult;
            }
        }

        /// <summary>
        /// Returns what onStatusMessageReceived stored last, or null before the first message.
        /// </summary>
        public StatusMessageResult getStatusMessageResult()
        {
            return statusMessageResult;
        }
        /// <summary>
        /// Set only by onDataAcquisitionCompleted, for every action value.
        /// </summary>
        public DataAcquisitionResult getDataAcquisitionResult()
        {
            return dataAcquisitionResult;
        }
        private void setDataAcquisitionResult(DataAcquisitionResult dataAcquisitionResult)
        {
            this.dataAcquisitionResult = dataAcquisitionResult;
        }

        /// <summary>
        /// Set only by onPosWifiOpReqCompleted.
        /// </summary>
        public PosWifiOpReqResult getPosWifiOpReqResult()
        {
            return posWifiOpReqResult;
        }

        private void setPosWifiOpReqResult(PosWifiOpReqResult posWifiOpReqResult)
        {
            this.posWifiOpReqResult = posWifiOpReqResult;
        }

        /// <summary>
        /// Set only by onCardInteractionCompleted.
        /// </summary>
        public CardInteractionResultExt getCardInteractionResult()
        {
            return cardInteractionResult;
        }
        private void setCardInteractionResult(CardInteractionResultExt cardInteractionResult)
        {
            this.cardInteractionResult = cardInteractionResult;
        }

        /// <summary>
        /// Unlike getTransactionResult, this asks the connection layer instead of returning the
        /// value the handlers stored here.
        /// </summary>
        public TransactionResult getLastTransactionResult()
        {
            return ConnectionLayer.getInstance().getLastTransactionResult();
        }

        /// <summary>
        /// A static call on ConnectionLayer, unlike getPosSoftwareVersion below, which goes through
        /// the layer instance.
        /// </summary>
        public string getSoftwareVersion()
        {
            return ConnectionLayer.getSoftwareVersion();
        }

        public string getPosSoftwareVersion() {
            return ConnectionLayer.getInstance().getPosSoftwareVersion();
        }

        public PosSoftwareUpdateResult getPosSoftwareUpdateResult() {
            lock (posSoftwareUpdateResultLock)
            {
                return lastPosSoftwareUpdateResult;
            }
        }

        /// <summary>
        /// Holds the receipt from the last onServiceOperationReceiptReception, or null before any
        /// receipt.
        /// </summary>
        public ServiceOperationReceipt getServiceOperationReceipt()
        {
            lock (serviceOperationReceiptLock)
            {
                return serviceOperationReceipt;
            }
        }
    
        /// <summary>
        /// The remaining command and query methods forward to the layer instance without touching
        /// the queue or the stored results.
        /// </summary>
        public void showPosMenu() {
            ConnectionLayer.getInstance().showPosMenu();
        }
        
        /// <summary>
        /// Hands this adapter to the connection layer before checking whether startup took effect.
        /// </summary>
        public void startup()
        {
            ConnectionLayer.getInstance().startup(this);
            // If the layer is already started when startup returns, POSCONNECTION is queued here.
            // onPosConnection queues the same event, so a caller can receive it from either path.
            if (ConnectionLayer.getInstance().isStartedUp())
            {
                setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION);
            }
            // Logged after the event is queued, whether or not startup succeeded.
            logger.info("terminal startup...");
        }

        /// <summary>
        /// Only forwards; queued events and stored results are left as they are.
        /// </summary>
        public void shutdown()
        {
            ConnectionLayer.getInstance().shutdown();
            logger.info("terminal shutdown...");
        }

        public DeviceIdentifier getCurrentPos()
        {
            return ConnectionLayer.getInstance().getCurrentPos();
        }

        public Boolean isStartedUp()
        {
            return ConnectionLayer.getInstance().isStartedUp();
        }

        public String getPosId()
        {
            return ConnectionLayer.getInstance().getPosId();
        }

        public String getTerminalId()
        {
            return ConnectionLayer.getInstance().getTerminalId();
        }

        public void setUserID(string userId)
        {
            ConnectionLayer.getInstance().setUserId(userId);
        }

        /// <summary>
        /// Returns the layer's Boolean unchanged; this class stores nothing about the attempt.
        /// </summary>
        public Boolean connectPos(DeviceIdentifier deviceIdentifier)
        {
            return ConnectionLayer.getInstance().connectPos(deviceIdentifier);
        }

        /// <summary>
        /// Forwards only; currentPosStatus changes only when onPosStatusChanged runs.
        /// </summary>
        public void disconnectPos()
        {
            ConnectionLayer.getInstance().disconnectPos();
        }

        /// <summary>
        /// Maps onlineFlag to one of two fixed payTechFilter strings and always sends a cashback of
        /// 0.
        /// </summary>
        public void payment(string terminalId, int amount, string idtrx, Boolean onlineFlag, string field47AddData, string field48AddData)
        {
            logger.info("payment transaction started...");
            string payTechFilter = "";

            // true selects the first filter string and false the second. paymentWithFilter lets
            // the caller pass any filter instead.
            if (onlineFlag)
                payTechFilter = "FC80";
            else
                payTechFilter = "FC40";
            
            ConnectionLayer.getInstance().payment(terminalId, amount, 0, idtrx, payTechFilter, field47AddData, field48AddData);
        }
        /// <summary>
        /// Same path as payment, but the caller's payTechFilter is passed as given and cashback
        /// stays 0.
        /// </summary>
        public void paymentWithFilter( string terminalId, int amount, string idtrx, string payTechFilter, string field47AddData, string field48AddData)
        {
            logger.info("payment with filter transaction started...");

            ConnectionLayer.getInstance().payment(terminalId, amount, 0, idtrx, payTechFilter, field47AddData, field48AddData);

        }
        /// <summary>
        /// The only payment entry that sends a non-zero cashback. amount and cashbackAmount go to
        /// the layer as separate arguments, so 1000 and 200 are passed as 1000 and 200, not summed.
        /// </summary>
        public void paymentWithCashback(string terminalId, int amount, int cashbackAmount, string idtrx, string payTechFilter, string field47AddData, string field48AddData)
        {
            logger.info("payment with cashback transaction started...");

            ConnectionLayer.getInstance().payment(terminalId, amount, cashbackAmount, idtrx, payTechFilter, field47AddData, field48AddData);

        }

        public void reboot(byte[] actionBitmap)
        {
            logger.info("reboot");

            // actionBitmap is passed through unchanged, with no length check here.
            ConnectionLayer.getInstance().reboot(actionBitmap);

        }

        /// <summary>
        /// This overload, taking only amount and idtrx, goes to customizedPayment, a path separate
        /// from the terminal-id payments. No filter or additional data is sent.
        /// </summary>
        public void payment(int amount, string idtrx)
        {
            logger.info("customized payment transaction started...");

            ConnectionLayer.getInstance().customizedPayment(amount, idtrx);
        }

        public void dataAcquisition(DataAcquisitionRequest dataAcquisitionRequest)
        {
            logger.info("Data Acquisition started...");

            ConnectionLayer.getInstance().dataAcquisition(dataAcquisitionRequest);
        }

        public void cardInteraction(CardInteractionRequest cardInteractionRequest)
        {
            logger.info("Card Interaction started...");

            ConnectionLayer.getInstance().cardInteraction(cardInteractionRequest);
        }

        /// <summary>
        /// This and onCustomizedPaymentStopped only relay to the layer; the amount and the int
        /// result are passed unchanged.
        /// </summary>
        public void onCustomizedPaymentStarted(int amount)
        {
            logger.info("on customized payment started transaction started...");

            ConnectionLayer.getInstance().onCustomizedPaymentStarted(amount);
        }

        public void onCustomizedPaymentStopped(int result)
        {
            logger.info("on customized payment stopped transaction started...");

            ConnectionLayer.getInstance().onCustomizedPaymentStopped(result);
        }

        /// <summary>
        /// All thirteen strings pass through in order without checks; amount travels as a string
        /// here. The log text matches reversePayment, so the log alone does not tell the two apart.
        /// </summary>
        public void reverseReactivePayment(string terminalId, string paymentIdTrx, string idtrx, string AIIC, string amount, string autCode, string cardPAN, string date, string preAuthCode, string stan, string time, string field47, string field48)
        {
            logger.info("reverse payment transaction started...");

            ConnectionLayer.getInstance().reverseReactivePayment(terminalId, paymentIdTrx, idtrx, AIIC, amount, autCode, cardPAN, date, preAuthCode, stan, time, field47, field48);
        }
        /// <summary>
        /// Shorter reversal that sends only the terminal, the two transaction ids and the two
        /// additional-data fields.
        /// </summary>
        public void reversePayment(string terminalId, string paymentIdTrx, string idtrx, string field47, string field48)
        {
            logger.info("reverse payment transaction started...");

            ConnectionLayer.getInstance().reversePayment(terminalId, paymentIdTrx, idtrx, field47, field48);

        }
        /// <summary>
        /// Unlike most command methods, dll, posWifiOpReq and sendFileToTerminal log nothing before
        /// forwarding.
        /// </summary>
        public void dll(string terminalId, BankHost bankHost, string idtrx, string tidFlags)
        {
            ConnectionLayer.getInstance().dll(terminalId, bankHost, idtrx, tidFlags);
        }

        public void posWifiOpReq(int opOptions, PosWifiAPconn posWifiAPconn)
        {
            ConnectionLayer.getInstance().posWifiOpReq(opOptions, posWifiAPconn);
        }

        public void sendFileToTerminal(FileSendRequest fileSendRequest)
        {
            ConnectionLayer.getInstance().sendFileToTerminal(fileSendRequest);
        }

        public PosSwUpdateInfo getSwUpdateInfo()
        {
            return ConnectionLayer.getInstance().getSwUpdateInfo();
        }
        
        public PosInfo getPosInfo()
        {
            return ConnectionLayer.getInstance().getPosInfo();
        }

        public ConnectionError getConnectionError() {
            // Pairs with the lock in setconnectionError.
            lock (connectionErrorLock)
            {
                return connectionError;
            }
        }

        public void closeSession(string terminalId) {
            logger.info("close session...");

            ConnectionLayer.getInstance().closeSession(terminalId);
        }

        public void cancelTransaction() {
            logger.info("cancel transaction...");

            ConnectionLayer.getInstance().cancelTransaction();
        }
        /// <summary>
        /// Strings pass through unchanged, and optype is forwarded as an int with no range check
        /// here.
        /// </summary>
        public void preAuthorization(String terminalId, int amount, string idtrx, int optype, String preAuthCode, String addDataField47, String addDataField48)
        {
            logger.info("pre authorization...");

            ConnectionLayer.getInstance().preAuthorization(terminalId, amount, idtrx, optype, preAuthCode, addDataField47, addDataField48);
        }

        /// <summary>
        /// optype is forwarded as given. showTotalsResult later names only result optypes 1, 2 and
        /// 3.
        /// </summary>
        public void totalsSession(String terminalId, int optype)
        {
            logger.info("totals session...");

            ConnectionLayer.getInstance().totalsSession(terminalId, optype);
        }
        
        public void refund(String terminalId, int amount, String idtrx)
        {
            logger.info("refund...");

            ConnectionLayer.getInstance().refund(terminalId, amount, idtrx);
        }

        /// <summary>
        /// Three update entries reach different posSoftwareUpdate overloads. This one sends
        /// message, option bits and a TmsHost; posSoftwareUpdatePDM sends a kit file name, message
        /// and option; posSoftwareUpdate sends only the file name.
        /// </summary>
        public void posSoftwareUpdateReq(String msgToShow, uint updateOpt, TmsHost tmsHost) {
            logger.info("terminal software update...");

            ConnectionLayer.getInstance().posSoftwareUpdate(msgToShow, updateOpt, tmsHost);
        }
        
        public void posSoftwareUpdatePDM(String updateKitFilename, String msgToShow, uint updateOpt)
        {
            logger.info("terminal software update PDM...");
            logger.info("FILE: " + updateKitFilename);
            logger.info("MSG: " + msgToShow);
            // The option is logged in uppercase hex, so updateOpt 255 logs as FF.
            logger.info("OPTION: " + updateOpt.ToString("X"));
            ConnectionLayer.getInstance().posSoftwareUpdate(updateKitFilename, msgToShow, updateOpt);
        }

        public void posSoftwareUpdate(string updateKitFilename)
        {
            logger.info("terminal software update...");

            ConnectionLayer.getInstance().posSoftwareUpdate(updateKitFilename);
        }
        /*************************************************
         *  
         *      Events from the connection layer
         *      
         *************************************************/
        [ConnectionLayerStarted]
        public void onConnectionLayerStarted()
        {
            // Every handler below keeps the same order: store any payload first and call setEvent
            // last, so a caller that dequeues the event finds the payload already in place.
            logger.info("onConnectionLayerStarted");
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STARTED);
        }


        [ConnectionLayerStopped]
        public void onConnectionLayerStopped()
        {
            logger.info("onConnectionLayerStopped");
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STOPPED);
        }


        [PosConnection]
        public void onPosConnection()
        {
            logger.info("onTerminalConnection");

            // The terminal details are fetched only to log them. PosInfo is not stored here, so
            // callers read it through getPosInfo.
            PosInfo posInfo = ConnectionLayer.getInstance().getPosInfo();
            logger.info("terminal info: softwareRelease=" + posInfo.getSoftwareRelease() +
                " productCode=" + posInfo.getProductCode() + " productRelease=" + posInfo.getProductRelease());
            logger.info("terminal software version: " + ConnectionLayer.getInstance().getPosSoftwareVersion());
            logger.info("posId: " + ConnectionLayer.getInstance().getPosId());
            logger.info("terminalId: " + ConnectionLayer.getInstance().getTerminalId());

            // The same event startup may queue, so a caller can see POSCONNECTION more than once.
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION);
        }


        [PosConnectionError]
        public void onPosConnectionError(ConnectionError connectionError)
        {
            logger.info("onPosConnectionError: " + connectionError.getConnectionErrorCode());
            // Stored before the event, so getConnectionError already returns this error when
            // CONNECTIONERROR is dequeued.
            setconnectionError(connectionError);

            ConnectionErrorCode connectionErrorCode = connectionError.getConnectionErrorCode();
            // The three codes tested only add a log line. Every code, tested or not, still ends in
            // CONNECTIONERROR.
            if (connectionErrorCode.Equals(ConnectionErrorCode.CONNECTION_ERROR_INTERFACE_NOT_ENABLED)) {
                logger.info("onPosConnectionError: Bluetooth disabled!");
            }
            else {
                if (connectionErrorCode.Equals(ConnectionErrorCode.CONNECTION_ERROR_DEVICE_NOT_PAIRED)) {
                    logger.info("onPosConnectionError: no bluetooth pairing!");
                }
                else {
                    if (connectionErrorCode.Equals(ConnectionErrorCode.CONNECTION_ERROR_SERVICE_NOT_FOUND)) {
                        logger.info("onPosConnectionError: no bluetooth service!");
                    }
                }
            }

            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CONNECTIONERROR);
        }

        [PosStatusChanged]
        public void onPosStatusChanged(PosStatus posStatus)
        {
            logger.info("onPosStatusChanged");


            currentPosStatus = posStatus.getPosStatusCode();
            setPosStatus(currentPosStatus); 
            // The switch only logs. Every code, including unlisted ones reaching default, ends
            // with STATUSCHANGED.
            switch (currentPosStatus)
            {
                case PosStatusCode.POS_STATUS_DISCONNECTED:
                    logger.info("onPosStatusChanged: Terminal disconnected");
                    break;
                case PosStatusCode.POS_STATUS_OPERATIVE:
                    logger.info("onPosStatusChanged: Terminal operative");
                    break;
                case PosStatusCode.POS_STATUS_TO_CONFIGURE:
                    logger.info("onPosStatusChanged: Terminal to configure");
                    break;
                case PosStatusCode.POS_STATUS_TO_RECOVER:
                    logger.info("onPosStatusChanged: Terminal to recover");
                    break;
                case PosStatusCode.POS_STATUS_TAMPERED:
                    logger.info("onPosStatusChanged: Terminal tampered");
                    break;
                case PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS:
                    logger.info("onPosStatusChanged: operation in progress on terminal");
                    break;
                default:
                    logger.info("onPosStatusChanged: undefined");
                    break;
            }
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED);
        }

        [StatusMessageReceived]
        public void onStatusMessageReceived(StatusMessageResult statusMessageResult)
        {
            logger.info(">>> onStatusMessageReceived(StatusMessageResult statusMessageResult)");
            logger.info("statusMessageResult.getCode()  ==  " + statusMessageResult.getCode());
            logger.info("statusMessageResult.getDescription()  ==  " + statusMessageResult.getDescription());

            // Stored before the event, so getStatusMessageResult has it when STATUSMESSAGERECEIVED
            // is dequeued.
            setStatusMessageResult(statusMessageResult);

            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSMESSAGERECEIVED);
        }

        [PaymentCompleted]
        public void onPaymentCompleted(PaymentResult paymentResult)
        {
            logger.info("onPaymentCompleted");
            // Replaces lastTransactionResult whatever kind it held before.
            setTransactionResult(paymentResult);
            // Logging only; it runs after the result is stored and before the event is queued.
            showPaymentResult(paymentResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED);
        }


        [RebootCompleted]
        public void onRebootCompleted(RebootResult rebootResult)
        {
            logger.info("onRebootCompleted");
            // Reboot has no show step; only the result is stored, and nothing beyond the handler
            // name is logged.
            setTransactionResult(rebootResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REBOOTCOMPLETED);
        }
        [PreAuthorizationCompleted]
        public void onPreAuthorizationCompleted(PreAuthorizationResult preAuthorizationResult)
        {
            logger.info("onPreAuthorizationCompleted");
            setTransactionResult(preAuthorizationResult);
            // Logs the common fields and any receipt rows; updateTransactionResult adds nothing
            // type-specific for this type.
            showPreAuthorizationResult(preAuthorizationResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PREAUTHORIZATIONDCOMPLETED);
        }
        [TotalsSessionCompleted]
        public void onTotalsSessionCompleted(TotalsResult totalsResult)
        {
            logger.info("onTotalsSessionCompleted");

            setTransactionResult(totalsResult);
            // Logs per optype, then the common fields and any receipt.
            showTotalsResult(totalsResult);

            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_TOTALCOMPLETED);
        }

        [RefundCompleted]
        public void onRefundCompleted(RefundResult refundResult)
        {
            logger.info("onRefundCompleted");
            setTransactionResult(refundResult);
            // The extra transaction ID log comes from showRefundResult.
            showRefundResult(refundResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REFUNDCOMPLETED);
        }

        [ReversalCompleted]
        public void onReversalCompleted(ReversalResult reversalResult)
        {
            logger.info("onReversalCompleted");
            // Reversal and DLL results are stored but not passed to updateTransactionResult, so
            // the reversal branch there is not reached from this handler.
            setTransactionResult(reversalResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REVERSALCOMPLETED);
        }

        [DllCompleted]
        public void onDllCompleted(DllResult dllResult)
        {
            // The terminal id logged comes from the connection layer, not from dllResult.
            logger.info("onDllCompleted terminalId: " + ConnectionLayer.getInstance().getTerminalId());
            setTransactionResult(dllResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DLLCOMPLETED);
        }

        [PosSoftwareUpdateCompleted]
        public void onPosSoftwareUpdateCompleted(PosSoftwareUpdateResult posSoftwareUpdateResult)
        {
            logger.info("onPosSoftwareUpdateCompleted: result=" + posSoftwareUpdateResult.getResult());
            // Kept apart from lastTransactionResult, so a software update leaves the last payment
            // or other transaction result in place.
            setPosSoftwareUpdateResult(posSoftwareUpdateResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSSOFTWAREUPDATECOMPLETED);
        }
        
        [CloseSessionCompleted]
        public void onCloseSessionCompleted(CloseSessionResult closeSessionResult)
        {
            logger.info("onCloseSessionCompleted");
            // Stored before showCloseSessionResult logs it through the CLOSESESSION branch of
            // updateTransactionResult.
            setTransactionResult(closeSessionResult);
            showCloseSessionResult(closeSessionResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CLOSESESSIONCOMPLETED);
        }

        [DataAcquisitionCompleted]
        public void onDataAcquisitionCompleted(DataAcquisitionResult dataAcquisitionResult)
        {
            logger.info("onDataAcquisitionCompleted");
            // Action value 1 logs the data and the result, and 2 also logs the format. Any other
            // value logs neither, but the result is still stored and the event still queued.
            if (dataAcquisitionResult.GetActionValue() == 1)
            {
                logger.info("data: " + dataAcquisitionResult.GetData());
                logger.info("result: " + DataAcquisitionResultCodeExtension.GetValue(dataAcquisitionResult.GetResult()));
            }
            else if (dataAcquisitionResult.GetActionValue() == 2)
            {
                logger.info("data: " + dataAcquisitionResult.GetData());
                logger.info("dataFormat: " + dataAcquisitionResult.GetDataAcquisitionFormatCode());
                logger.info("result: " + DataAcquisitionResultCodeExtension.GetValue(dataAcquisitionResult.GetResult()));
            }
            setDataAcquisitionResult(dataAcquisitionResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DATAACQUISTIONCOMPLETED);
        }

        [CardInteractionCompleted]
        public void onCardInteractionCompleted(CardInteractionResultExt cardInteractionResult)
        {
            logger.info(">>>  onCardInteractionCompleted(CardInteractionResult cardInteractionResult)");
            logger.info("\n\n********************************\n\n");
            logger.info("ATR: " + cardInteractionResult.GetAtr() + "\n");
            logger.info("ATR LENGHT: " + cardInteractionResult.GetAtrLength() + "\n");
            logger.info("CANCELLED COMMAND: " + cardInteractionResult.GetCancelledCommand() + "\n");
            logger.info("CARD INTERACTION COMMAND: " + cardInteractionResult.GetCardInteractionCommand() + "\n");
            logger.info("CLESS CARD TYPE: " + cardInteractionResult.GetClessCardType() + "\n");
            logger.info("ICC CARD TYPE: " + cardInteractionResult.GetIccCardType() + "\n");
            // The ?. makes a null response log an empty length instead of throwing.
            logger.info("RESPONSE LEN: " + cardInteractionResult.GetResponse()?.Length + "\n");
            logger.info("RESULT CODE: " + cardInteractionResult.GetResultCode() + "\n");
            logger.info("\n\n********************************\n\n");

            setCardInteractionResult(cardInteractionResult);
            // Cleared after the result is stored and before the event is queued, so code reacting
            // to CARDINTERACTIONCOMPLETED already sees false.
            StaticStatus.noLogCardIntercation = false;
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CARDINTERACTIONCOMPLETED);
        }

        [ReceiptReception]
        public void onServiceOperationReceiptReception(ServiceOperationReceipt serviceOperationReceipt)
        {
            logger.info("onServiceOperationReceiptReception: operationType=" + serviceOperationReceipt.getOperationType());
            setServiceOperationReceipt(serviceOperationReceipt);
            // The stored receipt is also logged row by row; it is passed where a Receipt is
            // expected.
            updateReceiptText(serviceOperationReceipt);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_RECEIPTRECEPTION);
        }

        [SendFileToPosCompleted]
        public void onSendFileToPosCompleted(SendFileToTerminalResult sendFileToTerminalResult)
        {
            logger.info("onSendFileToPosCompleted");
            // The result is logged through ToString but not stored, so no getter returns it after
            // SENDFILETOPOSCOMPLETED.
            logger.info(sendFileToTerminalResult.ToString());
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_SENDFILETOPOSCOMPLETED);
        }

        [PosWifiOpReq]
        public void onPosWifiOpReqCompleted(PosWifiOpReqResult posWifiOpReqResult)
        {
            logger.info("onPosWifiOpReqCompleted");
            logger.info(posWifiOpReqResult.ToString());
            // Stored after logging and before the event, so getPosWifiOpReqResult has it when
            // POSWIFIOPREQCOMPLETED is dequeued.
            setPosWifiOpReqResult(posWifiOpReqResult);
            setEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSWIFIOPREQCOMPLETED);
        }

        /// <summary>
        /// Every handler ends here; the lock is shared with getEvent, so enqueue and dequeue never
        /// overlap.
        /// </summary>
        private void setEvent(MobilePosAdapterEvent newevent)
        {
            lock (eventstatelock)
            {
                logger.info("Enqueue Event: " + newevent);
                eventQueue.Enqueue(newevent);
            }
        }
        /// <summary>
        /// Written under the same lock that getPosStatus reads under.
        /// </summary>
        private void setPosStatus(PosStatusCode posStatusCode)
        {
            lock (posstatuslock)
            {
                currentPosStatus = posStatusCode;
            }
        }
        /// <summary>
        /// Has no type check: any TransactionResult, including a reboot or DLL result, replaces the
        /// previous one.
        /// </summary>
        private void setTransactionResult(TransactionResult transactionResult)
        {
            lock (transactionResultLock)
            {
                lastTransactionResult = transactionResult;
            }
        }
        /// <summary>
        /// Set without a lock, unlike the transaction and connection-error setters.
        /// </summary>
        private void setStatusMessageResult(StatusMessageResult statusMessageResult)
        {
            this.statusMessageResult = statusMessageResult;
        }

        private void showTotalsResult(TotalsResult totalsResult)
        {
            // Optype 1 is labelled local, 2 daily and 3 host; any other value logs an unknown line
            // without the result.
            if(totalsResult.getOptype() == 1)
            {
                logger.info("local totals  completed: result " + totalsResult.getTransactionResult());
            }
            else
                if(totalsResult.getOptype() == 2)
            {
                logger.info("daily totals  completed: result " + totalsResult.getTransactionResult());
            }
            else
                        if (totalsResult.getOptype() == 3)
            {
                logger.info("host totals  completed: result " + totalsResult.getTransactionResult());
            }
            else
                logger.info("Unknow totals  completed: result ");
            
            // Runs for every optype, known or not. Receipt rows are logged only when
            // isReceiptPresent is true.
            updateTransactionResult(totalsResult);
            if (totalsResult.isReceiptPresent()) {
                updateReceiptText ( totalsResult.getReceipt());
            }

        }

        private void setPosSoftwareUpdateResult(PosSoftwareUpdateResult posSoftwareUpdateResult)
        {
            lock (posSoftwareUpdateResultLock)
            {
                lastPosSoftwareUpdateResult = posSoftwareUpdateResult;
            }
        }
        private void setServiceOperationReceipt(ServiceOperationReceipt serviceOperationReceipt)
        {
            lock (serviceOperationReceiptLock)
            {
                this.serviceOperationReceipt = serviceOperationReceipt;
            }
        }

        /// <summary>
        /// Called from onPosConnectionError before the event is queued.
        /// </summary>
        private void setconnectionError(ConnectionError connectionError)
        {
            lock (connectionErrorLock)
            {
                this.connectionError = connectionError;
            }
        }

        /// <summary>
        /// This and the other show methods log a one-line summary, then the common fields, then the
        /// receipt if one is present.
        /// </summary>
        private void showPaymentResult(PaymentResult paymentResult) {
            logger.info("payment completed: result " + paymentResult.getTransactionResult());
            updateTransactionResult(paymentResult);
            if (paymentResult.isReceiptPresent()) {
                updateReceiptText(paymentResult.getReceipt());
            }
        }

        private void showRefundResult(RefundResult refundResult) {
            logger.info("refund completed: result " + refundResult.getTransactionResult() + " transaction ID "
                + refundResult.getTransactionId());
            updateTransactionResult(refundResult);
            if (refundResult.isReceiptPresent()) {
                updateReceiptText(refundResult.getReceipt());
            }
        }

        private void showPreAuthorizationResult(PreAuthorizationResult preAuthorizationResult) {
            logger.info("pre authorization completed: result " + preAuthorizationResult.getTransactionResult());
            updateTransactionResult(preAuthorizationResult);
            if (preAuthorizationResult.isReceiptPresent()) {
                updateReceiptText(preAuthorizationResult.getReceipt());
            }
        }

        private void showCloseSessionResult(CloseSessionResult closeSessionResult) {
            logger.info("close session completed: result " + closeSessionResult.getTransactionResult());
            updateTransactionResult(closeSessionResult);
            if (closeSessionResult.isReceiptPresent()) {
                updateReceiptText(closeSessionResult.getReceipt());
            }
        }

        /// <summary>
        /// Only logs the text it builds; it neither stores nor returns it. The eight common fields
        /// are written for every result.
        /// </summary>
        private void updateTransactionResult(TransactionResult transactionResult) {
            string outputString = "";
            outputString = outputString + "operationType: " + transactionResult.getOperationType().ToString() + "\n";
            outputString = outputString + "posId: " + transactionResult.getPosId() + "\n";
            outputString = outputString + "terminalId: " + transactionResult.getTerminalId() + "\n";
            outputString = outputString + "transactionId: " + transactionResult.getTransactionId() + "\n";
            outputString = outputString + "transactionResult: " + transactionResult.getTransactionResult().ToString() + "\n";
            outputString = outputString + "transactionDate: " + transactionResult.getTransactionDate() + "\n";
            outputString = outputString + "transactionTime: " + transactionResult.getTransactionTime() + "\n";
            outputString =  outputString + "stan: " + transactionResult.getStan() + "\n";

            // The cast follows getOperationType. A result reporting PAYMENT must be a
            // PaymentResult, REVERSAL a ReversalResult and CLOSESESSION a CloseSessionResult, or
            // the cast throws InvalidCastException. Other types log only the common fields.
            if (transactionResult.getOperationType().Equals(OperationType.OPERATION_TYPE_PAYMENT)) {
                PaymentResult paymentResult = (PaymentResult) transactionResult;
                outputString =   outputString + "amount: " + paymentResult.getAmount() + "\n";
                outputString = outputString + "pan: " + paymentResult.getPan() + "\n";
                outputString = outputString +  "cardType: " + paymentResult.getCardType() + "\n";
                outputString = outputString + "technologyType: " + paymentResult.getTechnologyType() + "\n";
                outputString = outputString +  "acquirerId: " + paymentResult.getAcquirerId() + "\n";
                outputString = outputString + "acquirerName: " + paymentResult.getAcquirerName() + "\n";
                outputString = outputString + "approvalCode: " + paymentResult.getApprovalCode() + "\n";
                outputString = outputString + "merchantId: " + paymentResult.getMerchantId() + "\n";
                outputString = outputString + "actionCode: " + paymentResult.getActionCode() + "\n";
                outputString = outputString +  "posMessage: " + paymentResult.getPosMessage() + "\n";
                outputString = outputString + "emvApplicationId: " + paymentResult.getEmvApplicationId() + "\n";
            }
            else
                if (transactionResult.getOperationType() == OperationType.OPERATION_TYPE_REVERSAL) {
                ReversalResult reversalResult = (ReversalResult) transactionResult;
                outputString =   outputString +  "amount: " + reversalResult.getAmount() + "\n";
                outputString = outputString + "pan: " + reversalResult.getPan() + "\n";
                outputString =  outputString + "cardType: " + reversalResult.getCardType() + "\n";
                outputString =   outputString +  "technologyType: " + reversalResult.getTechnologyType() + "\n";
                outputString =  outputString  + "acquirerId: " + reversalResult.getAcquirerId() + "\n";
                outputString =  outputString  + "acquirerName: " + reversalResult.getAcquirerName() + "\n";
                outputString =   outputString +  "merchantId: " + reversalResult.getMerchantId() + "\n";
                outputString =  outputString + "actionCode: " + reversalResult.getActionCode() + "\n";
            }
            else
                    if (transactionResult.getOperationType() == OperationType.OPERATION_TYPE_CLOSESESSION) {
                CloseSessionResult closeSessionResult = (CloseSessionResult) transactionResult;
                outputString =   outputString +  "result: " + closeSessionResult.getResult() + "\n";
                outputString =outputString + "remote totals: " + closeSessionResult.getRemoteTotals() + "\n";
            }

            logger.info(outputString);

        }

        /// <summary>
        /// Row numbers run from 1 to getNumReceiptRows inclusive, so with zero rows only the
        /// signature line is logged.
        /// </summary>
        private void updateReceiptText(Receipt receipt) {
            string outputString ="";
            outputString = outputString + "isSignatureRequired=" + receipt.isSignatureRequired()+ "\n";
            for (int rowNumber = 1; rowNumber <= receipt.getNumReceiptRows(); rowNumber++) {
                ReceiptRow receiptRow = receipt.getReceiptRowByRowNumber(rowNumber);
                
                outputString +="[";
                // Each attribute bit is tested on its own, whatever the indentation suggests, so
                // letters combine in D, C, S, L, M order. A row with only the double-height and
                // merchant bits set logs as [DM] followed by its text in angle brackets.
                if ((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_DOUBLE_HEIGHT) != 0)
                    outputString += "D";
                    if ((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_COMPRESSED) != 0)
                        outputString += "C";
                    if ((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_SIGNATURE) != 0)
                    outputString += "S";
                    if ((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_CLIENT) != 0)
                    outputString += "L";
                    if ((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_MERCHANT) != 0)
                    outputString += "M";
                outputString +="]";
                outputString += " <";
                outputString += receiptRow.getText();
                outputString += ">";
                outputString += "\n";

            }
            // The whole receipt goes out as one log entry, one line per row.
            logger.info(outputString);

        }
    }


}
