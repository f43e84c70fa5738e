/*
 * Acts as a single shared front end between a page object and a ConnectionLayerService that
 * carries out POS terminal operations. Each public operation logs its inputs and returns early
 * when the service is not started. Otherwise it forwards the request together with a Runnable
 * built by one of the doNotify factories. When the service runs that Runnable, the Runnable reads
 * the outcome back from the service, records some of it in fields, and passes it by reflection to
 * the bound page's method marked with the matching attribute. startup must be called first, since
 * it creates the service, hands it the event callbacks and sets the page that receives events.
 */
using MobilePosAdapter;
using MPos.ConnectionLayer.Common;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;

namespace MPos.ConnectionLayer
{
    /// <summary>
    /// Keeps one service and one bound page at a time; calling startup with a new page changes the
    /// target of every later notification without restarting the service.
    /// </summary>
    public class ConnectionLayer
    {

        /// <summary>
        /// The shared instance that getInstance creates lazily; being protected, it is visible to
        /// derived classes as well.
        /// </summary>
        protected static ConnectionLayer instance;

        /// <summary>
        /// Object whose attribute-marked methods receive every notification; while it is null,
        /// isPageBound returns false and every event is logged and dropped.
        /// </summary>
        private Object boundPage;
        /// <summary>
        /// Starts as a NullResult and is overwritten by the dll, payment, reboot, preauthorization,
        /// totals, reversal, close-session, cancel and refund completion callbacks, each time just
        /// before the page is notified.
        /// </summary>
        private TransactionResult lastTransactionResult = new NullResult();

        private Logger logger = new Logger("ConnectionLayer");

        /// <summary>
        /// Null until startLibPosService runs; isStartedUp treats null as not started, while the
        /// plain getters further down dereference it directly, so calling them before startup
        /// throws NullReferenceException.
        /// </summary>
        private ConnectionLayerService connectionLayerService;

        /// <summary>
        /// These four fields each keep the last result captured by the matching completion
        /// callback, stored just before the page handler is invoked.
        /// </summary>
        private DataAcquisitionResult dataAcquisitionResult = null;
        private CardInteractionResultExt cardInteractionResult = null;
        private SendFileToTerminalResult? sendFileToTerminalResult = null;
        private PosWifiOpReqResult posWifiOpReqResult = null;
        /// <summary>
        /// Replaced on every startup call, but only the handler present when startLibPosService
        /// runs is handed to the service, which happens only while the service is not yet started.
        /// </summary>
        private Handler mainThreadHandler;
        /// <summary>
        /// Kept here so that a server supplied before startup can be handed to the service as soon
        /// as startLibPosService creates it.
        /// </summary>
        private StreamServer streamServer = null;

        /// <summary>
        /// Creates the single instance on the first call; later calls return the same object
        /// whatever page is bound.
        /// </summary>
        public static ConnectionLayer getInstance()
        {
            if (instance == null)
            {
                instance = new ConnectionLayer();
            }
            return instance;
        }

        public static String getSoftwareVersion()
        {
            // Reports the version of the assembly that contains this class, formatted by
            // Version.ToString as dot-separated numbers, for example 1.2.0.0.
            return Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        private ConnectionLayer()
        {
           
        }

        public void setPosStreamServer(StreamServer streamServer)
        {
            this.streamServer = streamServer;
            // Forwarded at once only while the service is running; otherwise the stored value is
            // applied by startLibPosService before the service starts.
            if (isStartedUp())
            {
                this.connectionLayerService.setPosStreamServer(streamServer);
            }
        }

        /// <summary>
        /// Sets boundPage as the event target and starts the service if it is not running; a second
        /// call while running keeps the existing service and only swaps the page.
        /// </summary>
        public void startup(Object boundPage)
        {
            logger.info("startup");

            mainThreadHandler = new Handler();

            if (isStartedUp())
            {
                logger.info("startup: connection layer already started: bind with the new activity");
                // unbindFromLibPosService does nothing, so rebinding comes down to the assignment
                // of boundPage below.
                unbindFromLibPosService();
            }

            // The page is assigned before the service is started, so that a started or status
            // event raised by the background startup already finds a target.
            this.boundPage = boundPage;

            if (!isStartedUp())
            {
                // startLibPosService returns at its first await, so startup can return before the
                // service has finished starting, and isStartedUp may still report false for a
                // while.
                startLibPosService();
            }

            bindToLibPosService();
        }

        public void shutdown()
        {
            logger.info("shutdown");
            if (!isStartedUp())
            {
                logger.info("shutdown: connection layer already shutted down");
                return;
            }

            // Only asks the service to shut down; boundPage and the service object stay in place.
            // The page learns of the stop through the ConnectionLayerStopped callback that was
            // passed at startup.
            connectionLayerService.shutdown();
        }

        public void unbindActivity()
        {
            logger.info("unbindActivity");
            // Only logs and calls the empty unbindFromLibPosService; boundPage is not cleared
            // here.
            unbindFromLibPosService();
        }

        /// <summary>
        /// True only when the service exists and reports itself started; the started state itself
        /// is held by the service.
        /// </summary>
        public bool isStartedUp()
        {
            if (connectionLayerService == null)
            {
                return false;
            }

            return connectionLayerService.isStartedUp();
        }

        /// <summary>
        /// Returns true once the request is handed to the service, not when the POS is connected;
        /// the outcome arrives later as a PosConnection or PosConnectionError event on the page.
        /// deviceIdentifier must not be null, because the log line dereferences it before the
        /// startup check.
        /// </summary>
        public bool connectPos(DeviceIdentifier deviceIdentifier)
        {
            logger.info("connectPos: deviceIdentifier=" + deviceIdentifier.getDeviceType().ToString());
            if (!isStartedUp())
            {
                logger.info("connectPos: connection layer not started up");
                return false;
            }

            connectionLayerService.connectPos(deviceIdentifier,
                    doNotifyConnectionCompletionToMainThread(),
                    doNotifyConnectionErrorToMainThread());

            return true;
        }

        public void disconnectPos()
        {
            if (!isStartedUp())
            {
                logger.info("disconnectPos: connection layer not started up");
                return;
            }

            logger.info("disconnectPos");
            connectionLayerService.disconnectPos();
        }

        /// <summary>
        /// The getters from here down to getTerminalId forward straight to the service with no
        /// startup check, so they need startup to have created the service.
        /// </summary>
        public DeviceIdentifier getCurrentPos()
        {
            return connectionLayerService.getCurrentPos();
        }

        public PosSwUpdateInfo getSwUpdateInfo()
        {
            return connectionLayerService.getSwUpdateInfo();
        }

        public PosInfo getPosInfo()
        {
            return connectionLayerService.getPosInfo();
        }

        public String getPosSoftwareVersion()
        {
            return connectionLayerService.getPosSoftwareVersion();
        }

        public PosStatus getPosStatus()
        {
            return connectionLayerService.getPosStatus();
        }

        public StatusMessageResult getStatusMessageResult()
        {
            return connectionLayerService.getStatusMessageResult();
        }

        public String getPosId()
        {
            return connectionLayerService.getPosId();
        }

            public String getTerminalId()
        {
            return connectionLayerService.getTerminalId();
        }

        /// <summary>
        /// bankHost must not be null, because its address, port and GT index are logged before the
        /// startup check. On completion the result is stored in lastTransactionResult and sent as a
        /// DllCompleted event.
        /// </summary>
        public void dll(String terminalId, BankHost bankHost, String idtrx, String tidFlags)
        {
            logger.info("dll terminalId=" + terminalId + " ip=" + bankHost.getIpAddress()
                    + " port=" + bankHost.getTcpPort() + "tidFlags= "+tidFlags+"GT= "+bankHost.getGtIndex().ToString());
            if (!isStartedUp())
            {
                logger.info("dll: connection layer not started up");
                return;
            }
            connectionLayerService.dll(terminalId, bankHost, idtrx,tidFlags,
                    doNotifyDllCompletionToMainThread());
        }

        /// <summary>
        /// On completion the service's result is stored in posWifiOpReqResult and reported as a
        /// PosWifiOpReq event.
        /// </summary>
        public void posWifiOpReq(int opOptions, PosWifiAPconn posWifiAPconn)
        {
            logger.info("posWifiOpReq opOptions=" + opOptions);

            if (!isStartedUp())
            {
                logger.info("posWifiOpReq: connection layer not started up");
                return;
            }
            connectionLayerService.posWifiOpReq(opOptions, posWifiAPconn,
                    doNotifyPosWifiOpReqCompletionToMainThread());
        }

        /// <summary>
        /// The request is logged through its ToString; completion arrives as a
        /// SendFileToPosCompleted event.
        /// </summary>
        public void sendFileToTerminal(FileSendRequest fileSendRequest)
        {
            logger.info("sendFileToTerminal fileSendRequest=" + fileSendRequest);
            if (!isStartedUp())
            {
                logger.info("sendFileToTerminal: connection layer not started up");
                return;
            }
            connectionLayerService.sendFileToTerminal(fileSendRequest,
                    doNotifySendFileToTerminalCompletionToMainThread());
        }

        /// <summary>
        /// Amounts are passed on as given, with no range check here; completion updates
        /// lastTransactionResult and raises PaymentCompleted.
        /// </summary>
        public void payment(String terminalId, int amount, int cashbackAmount, String idtrx, String payTechFilter, String addDataField47, String addDataField48)
        {
            logger.info("Payment terminalId: " + terminalId + " amount: " + amount + " cashbackAmount: " + cashbackAmount + " idTrx: " + idtrx +  " payTechFilter: " + payTechFilter + " addDataField47: " + addDataField47 + " addDataField48: " + addDataField48);
            if (!isStartedUp())
            {
                logger.info("payment: connection layer not started up");
                return;
            }
            connectionLayerService.payment(terminalId, amount,  cashbackAmount, idtrx, payTechFilter, addDataField47, addDataField48,
                    doNotifyPaymentCompletionToMainThread());
        }

        /// <summary>
        /// Logs the array length and, unless StaticStatus.noLogCardIntercation is set, a hex dump
        /// that writes the high and then the low nibble of each byte. A line break comes before
        /// index 0 and every sixteenth index after it, so a 20-byte array prints bytes 0 to 15 on
        /// one line and bytes 16 to 19 on the next. byteArray must not be null.
        /// </summary>
        private void logByteArrayInfo(byte[] byteArray, String name)
        {
            logger.info("1 >>>  logByteArray [" + StaticStatus.noLogCardIntercation + "] (byte[] byteArray, string name)");

            StringBuilder sb = new StringBuilder();
            sb.Append(name + ": byteArrayLength: " + byteArray.Length);
            if (!StaticStatus.noLogCardIntercation)
            {
                for (int i = 0; i < byteArray.Length; i++)
                {
                    if (i % 16 == 0)
                    {
                        sb.Append('\n');
                    }
                    sb.Append(Utility.byteToHighNibble(byteArray[i]));
                    sb.Append(Utility.byteToLowNibble(byteArray[i]));
                }
            }

            logger.info(sb.ToString());
        }

        public void reboot(byte[] actionBitmap)
        {
            // The bitmap is logged before the startup check, so it must not be null even when the
            // service is not running; completion is reported as RebootCompleted.
            logByteArrayInfo(actionBitmap, "Reboo MASK");
            if (!isStartedUp())
            {
                logger.info("reboot: connection layer not started up");
                return;
            }
            connectionLayerService.reboot(actionBitmap,
                    doNotifyRebootCompletionToMainThread());
        }

        public void payment(PaymentInputData paymentInputData)
        {
            logger.info(">>> payment(PaymentInputData paymentInputData)");
            if (!isStartedUp())
            {
                logger.info("payment: connection layer not started up");
                return;
            }
        }

        /// <summary>
        /// dataAcquisitionRequest must not be null, since four of its fields are logged first;
        /// completion stores the result in dataAcquisitionResult and raises
        /// DataAcquisitionCompleted.
        /// </summary>
        public void dataAcquisition(DataAcquisitionRequest dataAcquisitionRequest)
        {
            logger.info("Data Acquisition Request --- actionValue=" + dataAcquisitionRequest.actionValue + " timeout=" + dataAcquisitionRequest.timeout + " customerCancel=" + dataAcquisitionRequest.customerCancel + " showOnDisplay=" + dataAcquisitionRequest.showOnDisplay);

            if (!isStartedUp())
            {
                logger.info("Data Acquisition: connection layer not started up");
                return;
            }
            connectionLayerService.dataAcquisition(dataAcquisitionRequest,
                    doNotifyDataAcquisitionCompletionToMainThread());
        }

        /// <summary>
        /// Forwards the user id with no completion callback, so no page event follows from this
        /// call.
        /// </summary>
        public void setUserId(string userId)
        {
            logger.info("set user id : " + userId);
            if (!isStartedUp())
            {
                logger.info("Set User ID: connection layer not started up");
                return;
            }
            connectionLayerService.setUserId(userId);
        }

        public void cardInteraction(CardInteractionRequest cardInteractionRequest)
        {
            logger.info(">>>  cardInteraction(CardInteractionRequest cardInteractionRequest)");
            // Every field of the request is logged before the startup check, so the request must
            // not be null; completion stores the result in cardInteractionResult and raises
            // CardInteractionCompleted.
            logger.info("Card Interaction Request --- apduCommands=" + cardInteractionRequest.apduCommands + " cardInteractionCommand=" + cardInteractionRequest.cardInteractionCommand + " ctlsOption=" + cardInteractionRequest.ctlsOption + " huntingTime=" + cardInteractionRequest.huntingTime + " iccOption=" + cardInteractionRequest.iccOption + " magOptions=" + cardInteractionRequest.magOptions + " powerOff=" + cardInteractionRequest.powerOff + " lastcmd=" + cardInteractionRequest.lastcmd + " samSlot=" + cardInteractionRequest.samSlot);

            if (!isStartedUp())
            {
                logger.info("Card Interaction: connection layer not started up");
                return;
            }
            connectionLayerService.cardInteraction(cardInteractionRequest,
                    doNotifyCardInteractionCompletionToMainThread());
        }

        /// <summary>
        /// Reuses the service's payment call with an empty terminal id, filter and additional data
        /// fields and a cashback of 0, so it shares the payment completion path and the
        /// PaymentCompleted event.
        /// </summary>
        public void customizedPayment(int amount, string idtrx)
        {
            logger.info("customized payment amount=" + amount + " idtrx=" + idtrx);
            if (!isStartedUp())
            {
                logger.info("customized payment: connection layer not started up");
                return;
            }
            connectionLayerService.payment("", amount, 0, idtrx, "", "", "",
                    doNotifyPaymentCompletionToMainThread());
        }

        /// <summary>
        /// This method and onCustomizedPaymentStopped only forward a value to the service; neither
        /// passes a callback, so neither raises a page event itself.
        /// </summary>
        public void onCustomizedPaymentStarted(int amount)
        {
            logger.info("onCustomizedPaymentStarted");
            if (!isStartedUp())
            {
                logger.info("onCustomizedPaymentStarted: connection layer not started up");
                return;
            }
            connectionLayerService.onCustomizedPaymentStarted(amount);
        }

        public void onCustomizedPaymentStopped(int result)
        {
            logger.info("onCustomizedPaymentStopped");
            if (!isStartedUp())
            {
                logger.info("onCustomizedPaymentStopped: connection layer not started up");
                return;
            }
            connectionLayerService.onCustomizedPaymentStopped(result);
        }

        /// <summary>
        /// Only the three identifiers are logged, while the card and amount fields go straight to
        /// the service. It shares the reversal callback with reversePayment, so both raise
        /// ReversalCompleted and update lastTransactionResult.
        /// </summary>
        public void reverseReactivePayment(string terminalId, string paymentIdTrx, string idtrx, string AIIC, string amount, string autCode, string cardPAN, string date, string preAuthCode, string stan, string time, string field47, string field48)
        {
            logger.info("reverseReactivePayment terminalId= " + terminalId + " paymentIdTrx=" + paymentIdTrx + " idtrx=" + idtrx);

            if (!isStartedUp())
            {
                logger.info("reverseReactivePayment: connection layer not started up");
                return;
            }
            connectionLayerService.reverseReactivePayment(terminalId, paymentIdTrx, idtrx, AIIC,  amount,  autCode,  cardPAN,  date,  preAuthCode,  stan,  time,  field47,  field48,
                    doNotifyReversalCompletionToMainThread());
        }

        public void reversePayment(string terminalId, string paymentIdTrx, string idtrx, string field47, string field48)
        {
            logger.info("reversePayment terminalId= " + terminalId + " paymentIdTrx=" + paymentIdTrx + " idtrx=" + idtrx);

            if (!isStartedUp())
            {
                logger.info("reversePayment: connection layer not started up");
                return;
            }
            connectionLayerService.reversePayment(terminalId, paymentIdTrx, idtrx, field47, field48,
                    doNotifyReversalCompletionToMainThread());
        }

        /// <summary>
        /// Nothing is logged before the startup check; completion updates lastTransactionResult and
        /// raises CloseSessionCompleted.
        /// </summary>
        public void closeSession(String terminalId)
        {
            if (!isStartedUp())
            {
                logger.info("closeSession: connection layer not started up");
                return;
            }
            connectionLayerService.closeSession(terminalId,
                    doNotifyCloseSessionCompletionToMainThread());
        }

        /// <summary>
        /// The completion callback reads the service's payment result and raises PaymentCompleted,
        /// so the page receives the cancel outcome in its payment handler.
        /// </summary>
        public void cancelTransaction()
        {
            if (!isStartedUp())
            {
                logger.info("cancelTransaction: connection layer not started up");
                return;
            }
            connectionLayerService.cancelTransaction(
                    doNotifyCancelTransactionCompletionToMainThread());
        }

        /// <summary>
        /// optype and preAuthCode pass through unchanged; completion stores the service's
        /// preauthorization result in lastTransactionResult and raises PreAuthorizationCompleted.
        /// </summary>
        public void preAuthorization(String terminalId, int amount, String idtrx, int optype, String preAuthCode, string addDataField47, string addDataField48)
        {
            if (!isStartedUp())
            {
                logger.info("preAuthorization: connection layer not started up");
                return;
            }
            connectionLayerService.preAuthorization(terminalId, amount, idtrx,
                   optype,preAuthCode, addDataField47, addDataField48, doNotifyPreAuthorizationCompletionToMainThread());
        }

        /// <summary>
        /// Completion stores the totals result in lastTransactionResult and raises
        /// TotalsSessionCompleted.
        /// </summary>
        public void totalsSession(String terminalId, int optype)
        {
            if (!isStartedUp())
            {
                logger.info("totalsSession: connection layer not started up");
                return;
            }
            connectionLayerService.totalsSession(terminalId, optype,
                    doNotifyTotalsSessionCompletionToMainThread());
        }

        /// <summary>
        /// Completion stores the refund result in lastTransactionResult and raises RefundCompleted.
        /// </summary>
        public void refund(String terminalId, int amount, String idtrx)
        {
            if (!isStartedUp())
            {
                logger.info("refund: connection layer not started up");
                return;
            }
            connectionLayerService.refund(terminalId, amount, idtrx,
                    doNotifyRefundCompletionToMainThread());
        }

        /// <summary>
        /// Reads the value held by the service, not the lastTransactionResult field, and uses the
        /// service without a null check, so it needs startup.
        /// </summary>
        public TransactionResult getLastTransactionResult()
        {
            logger.info("getLastTransactionResult");
            return connectionLayerService.getLastTransactionResult();
        }

        /**
         * Accepted extensions for the updateKitFilename: * .zip Example:
         * "YO_amp_12p14_updateKit.zip"
         *
         * @param updateKitFilename
         */
        public void posSoftwareUpdate(String updateKitFilename)
        {
            logger.info("Access Method Log:  posSoftwareUpdate ( {" + updateKitFilename + "} )");

            // Passes an empty message, update option 0 and no TmsHost. This overload calls the
            // service without a startup check, so the service must already exist.
            connectionLayerService.posSoftwareUpdate(updateKitFilename, "", 0, null,
                    doNotifyPosSoftwareUpdateCompletionToMainThread());
        }

        /**
         * Accepted extensions for the updateKitFilename: * .zip Example:
         * "YO_amp_12p14_updateKit.zip"
         *
         * @param updateKitFilename
         * @param msgToShow
         *            text to show during software update
         */
        public void posSoftwareUpdate(String updateKitFilename,
                                      String msgToShow, uint updateOpt)
        {
            logger.info("Access Method Log:  posSoftwareUpdate ( {" + updateKitFilename + "}, {" + msgToShow + "}, " + updateOpt + " )");
            if (!isStartedUp())
            {
                logger.info("posSoftwareUpdate: connection layer not started up");
                return;
            }
            connectionLayerService.posSoftwareUpdate(updateKitFilename,
                    msgToShow, updateOpt, null,
                    doNotifyPosSoftwareUpdateCompletionToMainThread());
        }

        /**
         * Accepted extensions for updateKitFilename: * .zip Example:
         * "YO_amp_12p14_updateKit.zip"
         *
         * @param msgToShow
         *            text to show during software update
         *
         */
        public void posSoftwareUpdate(String msgToShow, uint updateOpt,
                                      TmsHost tmsHost)
        {
            logger.info("posSoftwareUpdate msgToShow=" + msgToShow);
            if (!isStartedUp())
            {
                logger.info("posSoftwareUpdate: connection layer not started up");
                return;
            }
            // Passes an empty file name together with tmsHost, the reverse of the file-name
            // overloads, which pass a null TmsHost.
            connectionLayerService.posSoftwareUpdate("", msgToShow, updateOpt,
                    tmsHost, doNotifyPosSoftwareUpdateCompletionToMainThread());
        }

        public void showPosMenu()
        {
            logger.info("showPosMenu");
            if (!isStartedUp())
            {
                logger.info("showPosMenu: connection layer not started up");
                return;
            }
            // Forwards with no completion callback, so no page event follows from this call.
            connectionLayerService.showPosMenu();
        }

        /// <summary>
        /// Declared async void, so callers cannot await it. The service object is created and
        /// assigned before the first await, so isStartedUp can consult it straight away.
        /// </summary>
        private async void startLibPosService()
        {

            connectionLayerService = new ConnectionLayerService();
            // Applied before startup, so that a server set earlier through setPosStreamServer is
            // in place when the service starts.
            connectionLayerService.setPosStreamServer(this.streamServer);

            // The service's startup runs on a thread-pool task and receives the Handler and five
            // Runnables, for the started, stopped, POS status, receipt and status-message events.
            await Task.Factory.StartNew(() =>
            {
                logger.info("Start task connectionLayerService");
                connectionLayerService.startup(mainThreadHandler,
                        doNotifyConnectionLayerStartedToMainThread(),
                        doNotifyConnectionLayerStoppedToMainThread(),
                        doNotifyPosStatusToMainThread(),
                        doNotifyServiceOperationReceiptToMainThread(),
                        doNotifyStatusMessageEventToMainThread());
            });
        }

        /// <summary>
        /// Does nothing; startup calls it after setting the page.
        /// </summary>
        private void bindToLibPosService()
        {
            /* There is no need to bind... */
        }

        /// <summary>
        /// Does nothing; it is called when a running layer is rebound by startup, by unbindActivity
        /// and by the stopped callback.
        /// </summary>
        private void unbindFromLibPosService()
        {
            /* There is no need to unbind... */
        }

        /// <summary>
        /// True whenever a page is bound; every notify method checks this first and only logs when
        /// it is false.
        /// </summary>
        private bool isPageBound(Type annotationType)
        {
            return boundPage != null;
        }

        /// <summary>
        /// Delivers an event that carries no data: the page's method marked with annotationType is
        /// looked up and invoked with no arguments, so that method must declare no parameters.
        /// </summary>
        private void notifyEvent(Type annotationType)
        {
            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name);
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name + " event to the method "
                        + boundPage.GetType().Name + "." + method.Name);

                try
                {
                    // A handler with the wrong parameter count makes Invoke throw
                    // TargetParameterCountException, and an exception thrown inside a handler
                    // comes back wrapped in TargetInvocationException. Both are caught and logged,
                    // so the Runnable that called this returns normally.
                    method.Invoke(boundPage, new object[0]);
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name + " notify: "
                            + e.Message);
                }
            }
            else
            {
                // Reached when the bound page has no method with this attribute; the event is
                // logged as an error and dropped.
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Same lookup and invoke as notifyEvent, but the handler receives the ConnectionError as
        /// its single argument. Its code is logged when no page is bound and before the invoke, so
        /// it must not be null on those paths.
        /// </summary>
        private void notifyConnectionErrorEvent(Type annotationType,
                                                ConnectionError connectionError)
        {
            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name
                        + ": connection error code="
                        + connectionError.getConnectionErrorCode());
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name
                        + " event to the method " + boundPage.GetType().Name + "."
                        + method.Name + " connection error code="
                        + connectionError.getConnectionErrorCode());

                try
                {
                    method.Invoke(boundPage, new object[] { connectionError });
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name + " notify: "
                            + e.Message);
                }
            }
            else
            {
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Passes the PosStatus as the handler's single argument; its status code is read for the
        /// log lines outside the try, so a null status throws before the handler runs.
        /// </summary>
        private void notifyPosStatusEvent(Type annotationType,
                                          PosStatus posStatus)
        {
            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name
                        + ": status code=" + posStatus.getPosStatusCode());
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name + " event to the method "
                        + boundPage.GetType().Name + "." + method.Name
                        + " status code=" + posStatus.getPosStatusCode());

                try
                {
                    method.Invoke(boundPage, new object[] { posStatus });
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name + " notify: "
                            + e.Message);
                }
            }
            else
            {
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Same pattern as the other notify methods, with an extra entry log; the result's code is
        /// read outside the try, so a null result is not caught here.
        /// </summary>
        private void notifyStatusMessageEvent(Type annotationType,
                StatusMessageResult statusMessageResult)
        {
            logger.info(">>> notifyStatusMessageEvent(Type annotationType, StatusMessageResult statusMessageResult)");

            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name
                        + ": status code=" + statusMessageResult.getCode());
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name + " event to the method "
                        + boundPage.GetType().Name + "." + method.Name
                        + " status code=" + statusMessageResult.getCode());

                try
                {
                    method.Invoke(boundPage, new object[] { statusMessageResult });
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name + " notify: "
                            + e.Message);
                }
            }
            else
            {
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Passes the receipt as the handler's single argument and logs its operation type, both
        /// when no page is bound and before the invoke.
        /// </summary>
        private void notifyServiceOperationReceiptEvent(Type annotationType,
                ServiceOperationReceipt serviceOperationReceipt)
        {
            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name
                        + ": service operation receipt type="
                        + serviceOperationReceipt.getOperationType());
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name
                        + " event to the method " + boundPage.GetType().Name + "."
                        + method.Name + " service operation receipt type="
                        + serviceOperationReceipt.getOperationType());

                try
                {
                    method.Invoke(boundPage, new object[] { serviceOperationReceipt });
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name + " notify: "
                            + e.Message);
                }
            }
            else
            {
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Generic completion delivery used by the operation callbacks. resultObject is passed
        /// unchecked, and a handler whose parameter type does not accept it makes Invoke throw
        /// ArgumentException, which is caught and logged.
        /// </summary>
        private void notifyCompletionEvent(Type annotationType,
                                           Object resultObject)
        {
            logger.info(">>> notifyCompletionEvent(Type annotationType, Object resultObject)");
            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name);
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name + " event to the method "
                         + boundPage.GetType().Name + "." + method.Name);

                try
                {
                    method.Invoke(boundPage, new object[] { resultObject });
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name
                            + " notify: " + e.Message);
                }
            }
            else
            {
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Like notifyCompletionEvent but typed to PosSoftwareUpdateResult; getResult is called for
        /// the log lines outside the try, so a null result throws there.
        /// </summary>
        private void notifyPosSoftwareUpdateCompletionEvent(
                Type annotationType, PosSoftwareUpdateResult posSoftwareUpdateResult)
        {
            if (!isPageBound(annotationType))
            {
                logger.info("notification not sent because there is no longer boundPage: " + annotationType.Name
                        + ": service operation receipt result="
                        + posSoftwareUpdateResult.getResult());
                return;
            }

            MethodInfo method = findMethodWithAnnotation(annotationType);
            if (method != null)
            {
                logger.info("notify " + annotationType.Name
                        + " event to the method " + boundPage.GetType().Name + "."
                        + method.Name + " service operation receipt result="
                        + posSoftwareUpdateResult.getResult());

                try
                {
                    method.Invoke(boundPage, new object[] { posSoftwareUpdateResult });
                }
                catch (System.Exception e)
                {
                    logger.error("failed " + annotationType.Name + " notify: "
                            + e.Message);
                }
            }
            else
            {
                logger.error("annotation " + annotationType.Name + " not found");
            }
        }

        /// <summary>
        /// Hands the attribute search on the current boundPage to Utility; a null return makes the
        /// notify methods log that the annotation was not found.
        /// </summary>
        private MethodInfo findMethodWithAnnotation(Type annotationType)
        {
            return Utility.findMethodWithAnnotation(annotationType, boundPage);
        }

        /// <summary>
        /// Each doNotify factory returns a new Runnable whose body runs only when the service
        /// invokes it. The data it passes is therefore read from the service at that moment, not
        /// when the request was made.
        /// </summary>
        private Runnable doNotifyConnectionLayerStartedToMainThread()
        {
            return new Runnable(() =>
            {
                notifyEvent(typeof(ConnectionLayerStartedAttribute));
            });
        }

        private Runnable doNotifyConnectionLayerStoppedToMainThread()
        {
            // Notifies the page first and then calls the empty unbind, so the stopped event still
            // reaches the page that is bound.
            return new Runnable(() =>
            {
                notifyEvent(typeof(ConnectionLayerStoppedAttribute));
                unbindFromLibPosService();
            });
        }

        private Runnable doNotifyConnectionCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                notifyEvent(typeof(PosConnectionAttribute));
            });
        }

        private Runnable doNotifyConnectionErrorToMainThread()
        {
            // The connection error is fetched from the service when the Runnable runs, so it
            // reflects the service's state at that time.
            return new Runnable(() =>
            {
                notifyConnectionErrorEvent(
                        typeof(PosConnectionErrorAttribute),
                        connectionLayerService.getConnectionError());
            });
        }

        private Runnable doNotifyPosStatusToMainThread()
        {
            // Reads the current PosStatus from the service on each run, so each status event
            // carries the value the service holds at that moment.
            return new Runnable(() =>
            {
                notifyPosStatusEvent(
                        typeof(PosStatusChangedAttribute),
                        connectionLayerService.getPosStatus());
            });
        }

        private Runnable doNotifyStatusMessageEventToMainThread()
        {
            return new Runnable(() =>
            {
                notifyStatusMessageEvent(
                        typeof(StatusMessageReceivedAttribute),
                        connectionLayerService
                                .getStatusMessageResult());
            });
        }

        private Runnable doNotifyServiceOperationReceiptToMainThread()
        {
            // Gives the page whatever getBufferedServiceOperationReceipt returns at the moment the
            // Runnable runs.
            return new Runnable(() =>
            {
                notifyServiceOperationReceiptEvent(
                        typeof(ReceiptReceptionAttribute),
                        connectionLayerService
                                .getBufferedServiceOperationReceipt());
            });
        }

        private Runnable doNotifyPosSoftwareUpdateCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                notifyPosSoftwareUpdateCompletionEvent(
                        typeof(PosSoftwareUpdateCompletedAttribute),
                        connectionLayerService
                                .getPosSoftwareUpdateResult());
            });
        }

        private Runnable doNotifyDllCompletionToMainThread()
        {
            // Records the dll result in lastTransactionResult, then passes the service's dll
            // result to the DllCompleted handler.
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getDllResult();
                notifyCompletionEvent(typeof(DllCompletedAttribute),
                        connectionLayerService.getDllResult());
            });
        }

        private Runnable doNotifyPosWifiOpReqCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                posWifiOpReqResult = connectionLayerService.getPosWifiOpReqResult();
                notifyCompletionEvent(typeof(PosWifiOpReqAttribute),
                        connectionLayerService.getPosWifiOpReqResult());
            });
        }

        private Runnable doNotifySendFileToTerminalCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                sendFileToTerminalResult = connectionLayerService.getSendFileToTerminalResult();
                notifyCompletionEvent(typeof(SendFileToPosCompletedAttribute),
                        connectionLayerService.getSendFileToTerminalResult());
            });
        }

        private Runnable doNotifyPaymentCompletionToMainThread()
        {
            // Shared by both payment overloads that call the service and by customizedPayment;
            // each request gets its own Runnable, but every one reads the service's current
            // payment result when it runs.
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getPaymentResult();
                notifyCompletionEvent(typeof(PaymentCompletedAttribute),
                        connectionLayerService.getPaymentResult());
            });
        }

        private Runnable doNotifyRebootCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getRebootResult();
                notifyCompletionEvent(typeof(RebootCompletedAttribute),
                        connectionLayerService.getRebootResult());
            });
        }

        private Runnable doNotifyDataAcquisitionCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                dataAcquisitionResult = connectionLayerService.GetDataAcquisitionResult();
                notifyCompletionEvent(typeof(DataAcquisitionCompletedAttribute),
                        connectionLayerService.GetDataAcquisitionResult());
            });
        }

        private Runnable doNotifyCardInteractionCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                cardInteractionResult = connectionLayerService.GetCardInteractionResult();
                notifyCompletionEvent(typeof(CardInteractionCompletedAttribute),
                        connectionLayerService.GetCardInteractionResult());
            });
        }

        private Runnable doNotifyPreAuthorizationCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.GetPreAuthorizatonResult();
                notifyCompletionEvent(typeof(PreAuthorizationCompletedAttribute), connectionLayerService.GetPreAuthorizatonResult());
            });
        }

        private Runnable doNotifyTotalsSessionCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.GetTotalsResult();
                notifyCompletionEvent(
                        typeof(TotalsSessionCompletedAttribute),
                        connectionLayerService
                                .GetTotalsResult());
            });
        }

        private Runnable doNotifyReversalCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getReversalResult();
                notifyCompletionEvent(typeof(ReversalCompletedAttribute),
                        connectionLayerService.getReversalResult());
            });
        }

        private Runnable doNotifyCloseSessionCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getCloseSessionResult();
                notifyCompletionEvent(typeof(CloseSessionCompletedAttribute),
                        connectionLayerService.getCloseSessionResult());
            });
        }

        private Runnable doNotifyCancelTransactionCompletionToMainThread()
        {
            // Sends the cancel outcome under PaymentCompletedAttribute with the service's payment
            // result, and stores that result in lastTransactionResult as a payment would.
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getPaymentResult();
                notifyCompletionEvent(typeof(PaymentCompletedAttribute),
                        connectionLayerService.getPaymentResult());
            });
        }

        private void notifyCancelTransactionCompletionEvent(Type annotationType,
                                                            PosStatus posStatus)
        {
        }

        private Runnable doNotifyRefundCompletionToMainThread()
        {
            return new Runnable(() =>
            {
                lastTransactionResult = connectionLayerService.getRefundResult();
                notifyCompletionEvent(typeof(RefundCompletedAttribute),
                        connectionLayerService.getRefundResult());
            });
        }


        /// <summary>
        /// Index-based lookup answered by the service; there is no startup check, so the service
        /// must exist.
        /// </summary>
        public long getTIDAbilitation(int idx)
        {
            return connectionLayerService.getTIDAbilitation(idx);
        }

        /// <summary>
        /// Scans the TID list in order and returns the abilitations of the first entry whose getTid
        /// equals termID, or 0 when none matches. For entries A with 5 and B with 9, termID B gives
        /// 9 and C gives 0. An empty list also gives 0, so a 0 cannot tell a missing terminal from
        /// one whose abilitations are 0.
        /// </summary>
        public long getTIDAbilitation(String termID)
        {
            long tidAbilitations = 0;

            List<TidInfo> tidsInfo = getTIDsInfo();

            for (int i = 0; i < tidsInfo.Count; i++)
            {

                if (tidsInfo[i].getTid().Equals(termID))
                {
                    tidAbilitations = tidsInfo[i].getTidAbilitations();
                    break;
                }
            }

            return tidAbilitations;
        }

        public List<TidInfo> getTIDsInfo()
        {
            // Fetches the list from the service on every call; getTIDAbilitation(String) goes
            // through here, so it also needs the service to exist.
            return connectionLayerService.getTIDsInfo();
        }
    }
}
