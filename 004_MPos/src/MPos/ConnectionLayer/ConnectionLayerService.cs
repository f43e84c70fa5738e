/*
 * Drives a POS terminal through a PosPlugin, keeps blocking calls off the caller's thread and
 * reports back by posting Runnables to a Handler. startup stores the Handler and the client
 * callbacks, then starts a notifier loop that checks the plugin each second for status changes and
 * service-operation receipts. connectPos builds the plugin and a keeper loop that, every five
 * seconds, reopens a dropped connection and forwards status-message events. Most commands store a
 * completion callback, run the plugin call on the thread pool, keep the answer in a field and post
 * the callback, and the client then reads the result through a getter. startup must come before
 * connectPos, and connectPos before commands, because those paths use mainThreadHandler and
 * posPlugin directly. shutdown stops the notifier, which stops the keeper, waits for it to clear
 * the current device and posts the stopped callback.
 */
using MobilePosAdapter;
using MPos.ConnectionLayer.Plugin;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace MPos.ConnectionLayer
{
    /// <summary>
    /// This class manages the connection to the terminal and all the commands related to it
    /// </summary>
    public sealed class ConnectionLayerService
    {
        /// <summary>
        /// Log lines go out under the name ConnectionLayerService, each prefixed with the calling
        /// thread's id.
        /// </summary>
        private Logger logger = new Logger("ConnectionLayerService");

        /// <summary>
        /// object used to comunicate with the terminal receiver
        /// </summary>
        private PosPlugin posPlugin;

        /// <summary>
        /// Every notification from this class is posted here. It is set by startup, which must
        /// therefore run before connectPos, because the keeper and command tasks post through it.
        /// </summary>
        private Handler mainThreadHandler;

        /// <summary>
        /// action to notify connection layer started
        /// </summary>
        private Runnable notifyConnectionLayerStartedToMainThread;

        /// <summary>
        /// action to notify connection layer stopped
        /// </summary>
        private Runnable notifyConnectionLayerStoppedToMainThread;

        /// <summary>
        /// Posted when the notifier starts, whenever the status code it reads differs from the last
        /// one seen, and once more when the notifier stops.
        /// </summary>
        private Runnable notifyStatusChangeToMainThread;

        /// <summary>
        /// action to notify the receipt received
        /// </summary>
        private Runnable notifyServiceOperationReceiptToMainThread;

        /// <summary>
        /// action to notify the connection to a terminal completed
        /// </summary>
        private Runnable notifyConnectionCompletedToMainThread;

        /// <summary>
        /// action to notify the connection to a terminal failed
        /// </summary>
        private Runnable notifyConnectionErrorToMainThread;

        /// <summary>
        /// action to notify the termination of the sent command
        /// </summary>
        private Runnable notifyOperationCompletedToMainThread;

        /// <summary>
        /// action to notify the termination of the sent software update command
        /// </summary>
        private Runnable notifyPosSoftwareUpdateCompletionToMainThread;

        /// <summary>
        /// action to notify a received status message
        /// </summary>
        private Runnable notifyStatusMessageEventToMainThread;

        /// <summary>
        /// flag used to stop background status notifier thread 
        /// </summary>
        private bool statusChangeNotifierRunning;

        /// <summary>
        /// lock used to synchronize the background task that keep the connection to a device
        /// </summary>
        private object connectionLock;

        /// <summary>
        /// flag to notify the background task that keeps the connection to a device has been started
        /// </summary>
        private bool connectionKeeperRunning;

        /// <summary>
        /// the current pos selected
        /// </summary>
        private DeviceIdentifier currentDeviceIdentifier;

        /// <summary>
        /// buffered service operation receipt
        /// </summary>
        private ServiceOperationReceipt bufferedServiceOperationReceipt;

        /// <summary>
        /// posSoftwareUpdate last update result
        /// </summary>
        private PosSoftwareUpdateResult posSoftwareUpdateResult;

        /// <summary>
        /// last dll result
        /// </summary>
        private DllResult dllResult;

        /// <summary>
        /// last reboot result
        /// </summary>
        private TransactionResult rebootResult;

        /// <summary>
        /// last PosWifiOpReqResult result
        /// </summary>
        private PosWifiOpReqResult posWifiOpReqResult;

        /// <summary>
        /// last payment result
        /// </summary>
        private PaymentResult paymentResult;

        /// <summary>
        /// last refund result
        /// </summary>
        private RefundResult refundResult;

        /// <summary>
        /// last data acquisition result
        /// </summary>
        private DataAcquisitionResult dataAcquisitionResult;

        /// <summary>
        /// last card interaction result
        /// </summary>
        private CardInteractionResultExt cardInteractionResult;

        /// <summary>
        /// last file send to terminal result
        /// </summary>
        private SendFileToTerminalResult sendFileToTerminalResult;

        /// <summary>
        /// last reversal result
        /// </summary>
        private ReversalResult reversalResult;

        /// <summary>
        /// last pre authorization result
        /// </summary>
        private PreAuthorizationResult preAuthorizatonResult;

        /// <summary>
        /// last totals session result
        /// </summary>
        private TotalsResult totalsResult;

        /// <summary>
        /// last close session result
        /// </summary>
        private CloseSessionResult closeSessionResult;

        private String lastRecvUserID;
        /// <summary>
        /// Handed to each plugin that connectPos creates, before that plugin's init. A change made
        /// after connectPos reaches only the next plugin.
        /// </summary>
        private StreamServer posStreamServer;

        public ConnectionLayerService()
        {
            // The constructor only logs; startup and connectPos set up everything the other
            // members use.
            logger.info("connection layer service created");
        }

        private void init()
        {
            statusChangeNotifierRunning = false;
            connectionKeeperRunning = false;
            currentDeviceIdentifier = null;
            bufferedServiceOperationReceipt = null;
            posSoftwareUpdateResult = null;
            connectionLock = new Object();
        }


        /// <summary>
        /// Call this before connectPos so that the new plugin receives the server.
        /// </summary>
        public void setPosStreamServer(StreamServer streamServer)
        {
            this.posStreamServer = streamServer;
        }

        /// <summary>
        /// Can be called again while the notifier runs. The new handler and callbacks replace the
        /// old ones, and the notifier uses them from then on, because it reads these fields on
        /// every post.
        /// </summary>
        public void startup(Handler mainThreadHandler, Runnable notifyConnectionLayerStartedToMainThread, Runnable notifyConnectionLayerStoppedToMainThread, Runnable notifyStatusChangeToMainThread, Runnable notifyServiceOperationReceiptToMainThread, Runnable notifyStatusMessageEventToMainThread)
        {
            logger.info("startup: service=" + this);
            this.mainThreadHandler = mainThreadHandler;
            this.notifyConnectionLayerStartedToMainThread = notifyConnectionLayerStartedToMainThread;
            this.notifyConnectionLayerStoppedToMainThread = notifyConnectionLayerStoppedToMainThread;
            this.notifyStatusChangeToMainThread = notifyStatusChangeToMainThread;
            this.notifyServiceOperationReceiptToMainThread = notifyServiceOperationReceiptToMainThread;
            this.notifyStatusMessageEventToMainThread = notifyStatusMessageEventToMainThread;

            // On a repeat call, while the loop already runs, no second loop is started. The
            // started and status-change callbacks are posted at once, so the new caller learns the
            // current state without waiting for a change.
            if (statusChangeNotifierRunning == false)
                backgroundExecution(doBackgroundStatusChangeNotifier());
            else
            {
                logger.info("background status changer notifier already started: notify connection layer started and status change to communicate currente status to the client");
                mainThreadHandler.post(notifyConnectionLayerStartedToMainThread);
                mainThreadHandler.post(notifyStatusChangeToMainThread);
            }
        }

        /// <summary>
        /// This only clears the flag. Within about a second the notifier sees it, stops the keeper,
        /// and posts the stopped callback once the keeper has ended, so the end of shutdown is
        /// signalled by that callback, not by this return.
        /// </summary>
        public void shutdown()
        {
            statusChangeNotifierRunning = false;
        }

        /// <summary>
        /// Becomes true when the notifier task starts running, not when startup returns. It becomes
        /// false as soon as shutdown is called, before the stop sequence has finished.
        /// </summary>
        public bool isStartedUp()
        {
            return statusChangeNotifierRunning;
        }

        /// <summary>
        /// Every code other than POS_STATUS_DISCONNECTED counts as connected. Unlike getPosStatus,
        /// this needs a plugin to exist.
        /// </summary>
        private bool isPosConnected()
        {
            return (posPlugin.getPosStatus().getPosStatusCode() != PosStatusCode.POS_STATUS_DISCONNECTED);
        }

        /// <summary>
        /// This getter and the other plain getters below forward to the plugin, so they need
        /// connectPos to have created one.
        /// </summary>
        public string getPosSoftwareVersion()
        {
            return posPlugin.getPosSoftwareVersion();
        }

        /// <summary>
        /// Holds the receipt the notifier loop saw most recently. Each new receipt replaces it, and
        /// it is kept after shutdown.
        /// </summary>
        public ServiceOperationReceipt getBufferedServiceOperationReceipt()
        {
            return bufferedServiceOperationReceipt;
        }

        public PosInfo getPosInfo()
        {
            return posPlugin.getPosInfo();
        }

        public PosSwUpdateInfo getSwUpdateInfo()
        {
            return posPlugin.getSwUpdateInfo();
        }

        public PosStatus getPosStatus()
        {
            // With no plugin yet, a fresh DISCONNECTED status is returned, which lets the notifier
            // poll from startup on, before any connectPos.
            if (posPlugin == null)
            {
                PosStatus posStatus = new PosStatus();
                posStatus.setPosStatusCode(PosStatusCode.POS_STATUS_DISCONNECTED);
                return posStatus;
            }
            return posPlugin.getPosStatus();
        }

        public string getPosId()
        {
            return posPlugin.getPosId();
        }

        public string getTerminalId()
        {
            return posPlugin.getTerminalId();
        }

        /// <summary>
        /// Runs the action on a thread-pool task. Because the method is async void, the caller
        /// returns at once and cannot observe when the action finishes; an action that throws is
        /// logged, so the exception does not end the process.
        /// </summary>
        private async void backgroundExecution(Runnable doBackgroundOperation)
        {
            await Task.Factory.StartNew(() =>
            {
                try
                {
                    doBackgroundOperation.run();
                }
                catch (Exception e)
                {
                    logger.error("background execution failed: " + e.Message);
                }
            });
        }

        /// <summary>
        /// Builds the notifier loop that startup runs. It posts started and a status change, then
        /// each second compares the status code with the last one seen and picks up any receipt the
        /// plugin holds, until shutdown clears the flag. After that it stops the keeper, waits for
        /// the device to be cleared and posts the final callbacks.
        /// </summary>
        private Runnable doBackgroundStatusChangeNotifier()
        {
            return new Runnable(() =>
            {
                logger.info("starting background status changer notifier");

                // The flag is set here, on the task, so isStartedUp reports the loop as running
                // only once it really runs.
                statusChangeNotifierRunning = true;

                mainThreadHandler.post(notifyConnectionLayerStartedToMainThread);
                mainThreadHandler.post(notifyStatusChangeToMainThread);

                // Baseline for change detection: if the first poll reads this same code, nothing
                // is posted, because a status change was just posted.
                PosStatusCode lastPosStatus = this.getPosStatus().getPosStatusCode();

                while (statusChangeNotifierRunning == true)
                {
                    PosStatusCode currentStatus = this.getPosStatus().getPosStatusCode();

                    // Example: polls reading DISCONNECTED, CONNECTED, CONNECTED post one change,
                    // at the second poll. A flip and a flip back within one second post nothing.
                    if (lastPosStatus != currentStatus)
                    {
                        mainThreadHandler.post(notifyStatusChangeToMainThread);
                        lastPosStatus = currentStatus;
                    }
                    // Before connectPos there is no plugin to ask for receipts.
                    if (posPlugin != null)
                    {
                        if (posPlugin.isServiceOperationReceiptPresent() == true)
                        {
                            // Replaces any earlier buffered receipt, so a client that reads late
                            // sees only the newest one.
                            bufferedServiceOperationReceipt = posPlugin.getServiceOperationReceipt();
                            logger.info("detected service operation receipt of type: " + bufferedServiceOperationReceipt.getOperationType().ToString());
                            mainThreadHandler.post(notifyServiceOperationReceiptToMainThread);
                        }
                    }
                    try
                    {
                        // One-second poll, so status changes and receipts are reported up to about
                        // a second late.
                        Thread.Sleep(1000);
                    }
                    catch (Exception)
                    {
                        // If the sleep fails, for example because the thread was interrupted,
                        // polling ends and the stop sequence begins at once.
                        break;
                    }
                }

                // This only clears the keeper flag; the keeper disconnects the plugin on its own
                // task.
                this.disconnectPos();

                // The keeper clears the identifier after its current five-second sleep and its
                // disconnect, so this can wait several seconds. If connectPos was never called the
                // identifier is null and the wait is skipped.
                while (this.currentDeviceIdentifier != null)
                {
                    try
                    {
                        Thread.Sleep(1000);
                    }
                    catch (Exception)
                    {
                        break;
                    }
                }

                // Posts a last status change so the client sees the disconnected state, and then
                // the stopped callback.
                mainThreadHandler.post(notifyStatusChangeToMainThread);
                mainThreadHandler.post(notifyConnectionLayerStoppedToMainThread);

                logger.info("ending background status changer notifier");
            });
        }

        /// <summary>
        /// Builds the one-shot connect attempt that the keeper starts. Under connectionLock it
        /// connects only if the plugin reports disconnected, posts the completed or error callback
        /// stored by connectPos, and pulses the lock so the waiting keeper resumes.
        /// </summary>
        private Runnable doBackgroundOpenConnection(DeviceIdentifier deviceIdentifier)
        {
            return new Runnable(() =>
            {
                logger.info("starting background open connection");

                // The keeper holds this lock while it starts this task and lets go of it only
                // inside Monitor.Wait. This block therefore runs once the keeper is already
                // waiting, so its PulseAll cannot be lost.
                lock (connectionLock)
                {
                    if (this.isPosConnected() == false)
                    {
                        logger.info("device not connected yet: connecting to the pos...");
                        // true means the attempt succeeded; in either case the keeper is woken
                        // below.
                        if (posPlugin.connectPos(deviceIdentifier) == true)
                        {
                            logger.info("conection to the pos succeded");
                            mainThreadHandler.post(notifyConnectionCompletedToMainThread);
                        }
                        else
                        {
                            logger.info("conection to the pos failed");
                            mainThreadHandler.post(notifyConnectionErrorToMainThread);
                        }
                    }
                    else
                    {
                        logger.info("device already connected");
                        // An already connected device is reported as a completed connection, so
                        // each attempt gives the client one callback, success or error.
                        mainThreadHandler.post(notifyConnectionCompletedToMainThread);
                    }

                    // Wakes the keeper blocked in Monitor.Wait. Without this the keeper would wait
                    // forever and stop checking the connection.
                    Monitor.PulseAll(connectionLock);
                }

                logger.info("ending background open connection");
            });
        }

        /// <summary>
        /// Builds the loop that connectPos starts. Every five seconds it checks the status: when
        /// disconnected it starts a connect attempt and waits for that attempt's pulse, and when
        /// connected it forwards any pending status-message flag. It ends when disconnectPos clears
        /// the flag or a later connectPos replaces the lock, and then disconnects its own plugin.
        /// </summary>
        private Runnable doBackgroundConnectionKeeper()
        {
            // The plugin and lock of this connectPos: a later connectPos makes new ones, and this
            // keeper then ends without touching them.
            PosPlugin keeperPlugin = posPlugin;
            Object keeperLock = connectionLock;
            return new Runnable(() =>
            {
                logger.info("starting connection keeper task");

                // Example: disconnectPos followed by connectPos within one sleep sets the flag
                // true again. connectPos also made a new lock, so this older keeper sees
                // keeperLock differ and ends, rather than running beside the new keeper.
                while (connectionKeeperRunning == true && keeperLock == connectionLock)
                {


                    if (posPlugin.getPosStatus().getPosStatusCode() == PosStatusCode.POS_STATUS_DISCONNECTED)
                    {
                        // The lock is held while the attempt is started and while waiting, so the
                        // attempt cannot enter its own locked block until Wait has let go of the
                        // lock.
                        lock (connectionLock)
                        {
                            backgroundExecution(doBackgroundOpenConnection(currentDeviceIdentifier));
                            try
                            {
                                // Returns once the attempt calls PulseAll. The lock is held again
                                // at that point and is released when this block ends.
                                Monitor.Wait(connectionLock);
                            }
                            catch (Exception exc)
                            {
                                logger.error("error waiting for connectionCondition in connection keeper: " + exc.Message);
                                // If the wait fails, the keeper stops, then disconnects and ends.
                                connectionKeeperRunning = false;
                            }
                        }
                        logger.info("connection keeper:  received ending of the connection task notify");
                    }
                    else
                    {
                        // The flag is cleared after posting, so each time the plugin raises it the
                        // client is told once. The flag is not checked while the status is
                        // disconnected.
                        if (posPlugin.getStatusMessageReceivedFlag() == true)
                        {
                            logger.info("doBackgroundConnectionKeeper:  mainThreadHandler.post(notifyStatusMessageEventToMainThread)");
                            mainThreadHandler.post(notifyStatusMessageEventToMainThread);
                            posPlugin.setStatusMessageReceivedFlag(false);
                        }
                    }

                    try
                    {
                        // Five-second period: a dropped connection is retried, and status messages
                        // are forwarded, up to five seconds late.
                        Thread.Sleep(5000);
                    }
                    catch (Exception exc)
                    {
                        logger.error("error during sleep in connection keeper: " + exc.Message);
                        connectionKeeperRunning = false;
                    }
                }

                // Disconnects the plugin this keeper was created with, not the posPlugin field,
                // which a later connectPos may already have replaced.
                keeperPlugin.disconnectPos();

                // Only the keeper whose lock is still current clears the device, so a retired
                // keeper does not erase the identifier of the connection that replaced it. This
                // clearing is also what ends the notifier's wait at shutdown.
                if (keeperLock == connectionLock)
                    this.currentDeviceIdentifier = null;

                logger.info("ending connection keeper task");

            });
        }

        /// <summary>
        /// No completion callback is posted; the menu call simply runs on its own pool task.
        /// </summary>
        private Runnable doBackgroundShowPosMenu()
        {
            return new Runnable(() =>
            {
                logger.info("starting background show pos menu");
                posPlugin.showPosMenu();
                logger.info("ending background show pos menu");

            });
        }


        /// <summary>
        /// Pattern shared by the result-returning commands below: call the plugin on the pool
        /// thread, store the answer in the matching field, then post the shared completion
        /// callback. The field is written before the post, so the result is already in place when
        /// the callback runs.
        /// </summary>
        private Runnable doBackgroundDll(string terminalId, BankHost bankHost, String idtrx, string tidFlags)
        {
            return new Runnable(() =>
            {
                logger.info("starting background dll");
                dllResult = posPlugin.dll(terminalId, bankHost, idtrx, tidFlags);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background dll");
            });
        }

        private Runnable doBackgroundPosWifiOpReq(Int32 opOptions, PosWifiAPconn posWifiAPconn)
        {
            return new Runnable(() =>
            {
                logger.info("starting background pos wifi op req");
                posWifiOpReqResult = posPlugin.posWifiOpReq(opOptions, posWifiAPconn);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background pos wifi op req");
            });
        }

        private Runnable doBackgroundSendFileToTerminal(FileSendRequest fileSendRequest)
        {
            return new Runnable(() =>
            {
                logger.info("starting background SendFileToTerminal");
                sendFileToTerminalResult = posPlugin.sendFileToTerminal(fileSendRequest);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background SendFileToTerminal");
            });
        }

        private Runnable doBackgroundDataAcquisition(DataAcquisitionRequest dataAcquisitionRequest)
        {
            return new Runnable(() =>
            {
                logger.info("starting data acquisition");
                dataAcquisitionResult = posPlugin.DataAcquisition(dataAcquisitionRequest);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending data acquisition");
            });
        }

        private Runnable doBackgroundSetUserId(string userId)
        {
            return new Runnable(() =>
            {
                logger.info("starting background set user Id ");
                // Before the first connection there is no plugin to take the user id.
                posPlugin?.setUserID(userId);
                logger.info("ending background set user Id");
            });
        }

        /// <summary>
        /// Unlike the other commands, a null answer leaves cardInteractionResult as it was and
        /// posts nothing.
        /// </summary>
        private Runnable doBackgroundCardInteraction(CardInteractionRequest cardInteractionRequest)
        {
            return new Runnable(() =>
            {
                logger.info("starting card interaction");
                CardInteractionResultExt result = posPlugin.CardInteraction(cardInteractionRequest);
                logger.info("posPlugin.CardInteraction(cardInteractionRequest) exit");
                // A cancel (ATZC) answers nothing: the interaction it cancels completes instead.
                if (result == null)
                    return;
                cardInteractionResult = result;
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending card interaction");
            });
        }

        /// <summary>
        /// paymentResult is replaced only if the call returns. If it throws, the old result stays
        /// and no callback is posted, because backgroundExecution only logs the exception.
        /// </summary>
        private Runnable doBackgroundPayment(string terminalId, int amount, int cashbackAmount, string idtrx, String payTechFilter, String field47AddData, String field48AddData)
        {
            return new Runnable(() =>
            {
                logger.info("starting background payment");
                paymentResult = posPlugin.payment(terminalId, amount, cashbackAmount, idtrx, payTechFilter, field47AddData, field48AddData);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background payment");
            });
        }

        private Runnable doBackgroundReboot(byte[] actionBitmap)
        {
            return new Runnable(() =>
            {
                logger.info("starting background reboot");
                rebootResult = posPlugin.reboot(actionBitmap);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background reboot");
            });
        }

        /// <summary>
        /// Fire-and-forget: neither of the customized-payment notices has a completion callback or
        /// a stored result.
        /// </summary>
        private Runnable doBackgroundOnCustomizedPaymentStarted(int amount)
        {
            return new Runnable(() =>
            {
                logger.info("starting background on customized payment started");
                posPlugin.onCustomizedPaymentStarted(amount);
                logger.info("ending background on customized payment started");
            });
        }

        private Runnable doBackgroundOnCustomizedPaymentStopped(int result)
        {
            return new Runnable(() =>
            {
                logger.info("starting background on customized payment stopped");
                posPlugin.onCustomizedPaymentStopped(result);
                logger.info("ending background on customized payment stopped");
            });
        }

        /// <summary>
        /// Both kinds of reversal write reversalResult, so getReversalResult returns whichever
        /// reversal finished last.
        /// </summary>
        private Runnable DoBackgroundReversalReactive(String terminalId, string paymentIdTrx, String idtrx, string AIIC,
            string amount, string autCode, string cardPAN, string date, string preAuthCode, string stan, string time, string field47,
            String field48)
        {
            return new Runnable(() =>
            {
                logger.info("starting background reversal");
                reversalResult = posPlugin.reverseReactivePayment(terminalId, paymentIdTrx, idtrx, AIIC,
            amount, autCode, cardPAN, date, preAuthCode, stan, time, field47, field48);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background reversal");
            });
        }

        private Runnable DoBackgroundReversal(String terminalId, string paymentIdTrx, String idtrx, string field47, string field48)
        {
            return new Runnable(() =>
            {
                logger.info("starting background reversal");
                reversalResult = posPlugin.reversePayment(terminalId, paymentIdTrx, idtrx, field47, field48);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background reversal");
            });
        }

        /// <summary>
        /// Posts through its own completion field, so a command started during an update does not
        /// replace the update's callback, and the update does not replace the command's.
        /// </summary>
        private Runnable DoBackgroundPosSoftwareUpdate(string updateKitFilename, String msgToShow, UInt32 updateOpt, TmsHost tmsHost)
        {
            return new Runnable(() =>
            {
                logger.info("starting background posSoftwareUpdate");

                posSoftwareUpdateResult = posPlugin.posSoftwareUpdate(updateKitFilename, msgToShow, updateOpt, tmsHost);

                mainThreadHandler.post(notifyPosSoftwareUpdateCompletionToMainThread);
                logger.info("ending background posSoftwareUpdate");
            });
        }

        private Runnable doBackgroundCloseSession(string terminalId)
        {
            return new Runnable(() =>
            {
                logger.info("starting background close session");
                closeSessionResult = posPlugin.closeSession(terminalId);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background close session");
            });
        }

        /// <summary>
        /// Posts nothing itself. The callback stored by cancelTransaction becomes the shared
        /// completion callback, so it runs when another operation's task next posts that field.
        /// </summary>
        private Runnable doBackgroundCancelTransaction()
        {
            return new Runnable(() =>
            {
                logger.info("starting background cancel transaction");
                posPlugin.cancelTransaction();
                logger.info("ending background cancel transaction");
            });
        }

        private Runnable doBackgroundPreAuthorization(String terminalId, int amount, String idtrx, int optype, String preAuthCode, String addDataField47, String addDataField48)
        {
            return new Runnable(() =>
            {
                logger.info("starting background pre authorization");
                preAuthorizatonResult = posPlugin.preAuthorization(terminalId, amount, idtrx, optype, preAuthCode, addDataField47, addDataField48);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background pre authorization");
            });
        }

        private Runnable doBackgroundTotalsSession(String terminalId, int optype)
        {
            return new Runnable(() =>
            {
                logger.info("starting background totals session");
                totalsResult = posPlugin.totalsSession(terminalId, optype);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background totals session");
            });
        }

        private Runnable doBackgroundRefund(String terminalId, int amount, String idtrx)
        {
            return new Runnable(() =>
            {
                logger.info("starting background refund");
                refundResult = posPlugin.refund(terminalId, amount, idtrx);
                mainThreadHandler.post(notifyOperationCompletedToMainThread);
                logger.info("ending background refund");
            });
        }

        //*************************POS COMMANDS OPERATIONS************************

        public void connectPos(DeviceIdentifier deviceIdentifier, Runnable notifyConnectionCompletedToMainThread, Runnable notifyConnectionErrorToMainThread)
        {
            // Starts a connection to the device unless a keeper is already running. If none is
            // running, it makes a fresh plugin of the matching kind, hands it the stream server
            // before init, makes a new lock that retires any older keeper, stores the callbacks
            // the connect attempts will post, and starts the keeper. The connection itself is made
            // by the keeper's first pass, not here.
            logger.info("connectPos: deviceIdentifier.deviveType: " + deviceIdentifier.getDeviceType().ToString());
            // While a keeper runs, success is posted at once without checking the device. A
            // different deviceIdentifier is ignored and the new callbacks are not stored, so later
            // connect attempts still post the older ones.
            if (this.connectionKeeperRunning == true)
            {
                logger.info("connection keeper task alreay started: notify connection to the client");
                mainThreadHandler.post(notifyConnectionCompletedToMainThread);
            }
            else
            {
                currentDeviceIdentifier = deviceIdentifier;
                connectionKeeperRunning = true;
                // DEVICE_TYPE_STUB selects PosStubPlugin; every other type selects
                // MessageDispatcher.
                if (currentDeviceIdentifier.getDeviceType() == DeviceType.DEVICE_TYPE_STUB)
                {
                    posPlugin = new PosStubPlugin();
                }
                else
                {
                    posPlugin = new MessageDispatcher();
                }

                // The stream server must be in place before init, which runs on the calling
                // thread.
                posPlugin.setPosStreamServer(posStreamServer);
                posPlugin.init();

                // A new lock object makes an older keeper that has not yet ended see a mismatch
                // and stop.
                connectionLock = new Object();

                // These are stored before the keeper starts, because its first connect attempt
                // posts one of them.
                this.notifyConnectionErrorToMainThread = notifyConnectionErrorToMainThread;
                this.notifyConnectionCompletedToMainThread = notifyConnectionCompletedToMainThread;

                logger.info("connectPos:  mainThreadHandler.post(notifyStatusMessageEventToMainThread)");
                backgroundExecution(doBackgroundConnectionKeeper());
            }
        }

        /// <summary>
        /// Wraps the plugin's last connection error code; a plugin must exist.
        /// </summary>
        public ConnectionError getConnectionError()
        {
            ConnectionError connectionError = new ConnectionError();
            connectionError.setConnectionErrorCode(posPlugin.getConnectionErrorCode());
            return connectionError;
        }

        /// <summary>
        /// Only clears the flag. The keeper notices after its current sleep, up to five seconds,
        /// then disconnects and clears getCurrentPos. A connectPos made in that window finds no
        /// keeper running and starts a new one.
        /// </summary>
        public void disconnectPos()
        {
            logger.info("disconnectPos");
            this.connectionKeeperRunning = false;
        }

        /// <summary>
        /// Non-null from connectPos until the current keeper ends.
        /// </summary>
        public DeviceIdentifier getCurrentPos()
        {
            return currentDeviceIdentifier;
        }

        public void showPosMenu()
        {
            backgroundExecution(doBackgroundShowPosMenu());
        }

        public TransactionResult getLastTransactionResult()
        {
            return posPlugin.getLastTransactionResult();
        }


        /// <summary>
        /// The callback is stored before scheduling, because the task posts whatever the shared
        /// field holds when it finishes. A command started before this one ends replaces that
        /// callback, so callbacks stay matched to their operations only when one operation runs at
        /// a time.
        /// </summary>
        public void dll(string terminalId, BankHost bankHost, String idtrx, String tidFlags, Runnable notifyDllCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyDllCompletedToMainThread;
            backgroundExecution(doBackgroundDll(terminalId, bankHost, idtrx, tidFlags));
        }


        public void posWifiOpReq(Int32 opOptions, PosWifiAPconn posWifiAPconn, Runnable notifyPosWifiOpReqCompletionToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyPosWifiOpReqCompletionToMainThread;
            backgroundExecution(doBackgroundPosWifiOpReq(opOptions, posWifiAPconn));
        }

        //------------------SEND FILE TO POS---------------
        public void sendFileToTerminal(FileSendRequest fileSendRequest, Runnable notifySendFileToTerminalCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifySendFileToTerminalCompletedToMainThread;
            backgroundExecution(doBackgroundSendFileToTerminal(fileSendRequest));
        }

        public SendFileToTerminalResult getSendFileToTerminalResult()
        {
            return this.sendFileToTerminalResult;
        }
        //------------------END SEND FILE TO POS---------------

        //------------------DATA ACQUISITION---------------------------------
        public void dataAcquisition(DataAcquisitionRequest dataAcquisitionRequest, Runnable notifyDataAcquisitionCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyDataAcquisitionCompletedToMainThread;

            backgroundExecution(doBackgroundDataAcquisition(dataAcquisitionRequest));
        }

        public void setUserId(string userId)
        {
            // Run at once, so that the operation asked next already carries the user id.
            doBackgroundSetUserId(userId).run();
        }

        public void cardInteraction(CardInteractionRequest cardInteractionRequest, Runnable notifyCardInteractionCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyCardInteractionCompletedToMainThread;

            backgroundExecution(doBackgroundCardInteraction(cardInteractionRequest));
        }
        //------------------END DATA ACQUISITION---------------------------

        public void payment(string terminalId, int amount, int cashbackAmount, string idtrx, String payTechFilter, String field47AddData, String field48AddData, Runnable notifyPaymentCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyPaymentCompletedToMainThread;

            backgroundExecution(doBackgroundPayment(terminalId, amount, cashbackAmount, idtrx, payTechFilter, field47AddData, field48AddData));
        }

        public void reboot(byte[] actionBitmap, Runnable doNotifyRebootCompletionToMainThread)
        {
            notifyOperationCompletedToMainThread = doNotifyRebootCompletionToMainThread;

            backgroundExecution(doBackgroundReboot(actionBitmap));
        }

        public void onCustomizedPaymentStarted(int amount)
        {
            backgroundExecution(doBackgroundOnCustomizedPaymentStarted(amount));
        }

        public void onCustomizedPaymentStopped(int result)
        {
            backgroundExecution(doBackgroundOnCustomizedPaymentStopped(result));
        }

        public void reverseReactivePayment(String terminalId, string paymentIdTrx, String idtrx, string AIIC,
            string amount, string autCode, string cardPAN, string date, string preAuthCode, string stan, string time, string field47, String field48, Runnable notifyReversalCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyReversalCompletedToMainThread;

            backgroundExecution(DoBackgroundReversalReactive(terminalId, paymentIdTrx, idtrx, AIIC,
            amount, autCode, cardPAN, date, preAuthCode, stan, time, field47, field48));
        }

        public void reversePayment(String terminalId, string paymentIdTrx, String idtrx, string field47, string field48, Runnable notifyReversalCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyReversalCompletedToMainThread;

            backgroundExecution(DoBackgroundReversal(terminalId, paymentIdTrx, idtrx, field47, field48));
        }

        public void closeSession(string terminalId, Runnable notifyCloseSessionCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyCloseSessionCompletedToMainThread;
            backgroundExecution(doBackgroundCloseSession(terminalId));
        }

        public void cancelTransaction(Runnable notifyCancelTransactionCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyCancelTransactionCompletedToMainThread;
            backgroundExecution(doBackgroundCancelTransaction());
        }

        public void preAuthorization(String terminalId, int amount, String idtrx, int optype, String preAuthCode, String addDataField47, String addDataField48,
            Runnable notifyPreAuthorizationCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyPreAuthorizationCompletedToMainThread;
            backgroundExecution(doBackgroundPreAuthorization(terminalId, amount, idtrx, optype, preAuthCode, addDataField47, addDataField48));
        }

        public void totalsSession(String terminalId, int optype, Runnable notifyTotalsSessionCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyTotalsSessionCompletedToMainThread;
            backgroundExecution(doBackgroundTotalsSession(terminalId, optype));
        }

        public void refund(String terminalId, int amount, String idtrx, Runnable notifyRefundCompletedToMainThread)
        {
            notifyOperationCompletedToMainThread = notifyRefundCompletedToMainThread;
            backgroundExecution(doBackgroundRefund(terminalId, amount, idtrx));
        }

        /// <summary>
        /// Sets the update's own callback field and leaves the shared one to the other commands.
        /// </summary>
        public void posSoftwareUpdate(string updateKitFilename, String msgToShow, UInt32 updateOpt, TmsHost tmsHost, Runnable notifyPosSoftwareUpdateCompletionToMainThread)
        {
            this.notifyPosSoftwareUpdateCompletionToMainThread = notifyPosSoftwareUpdateCompletionToMainThread;
            backgroundExecution(DoBackgroundPosSoftwareUpdate(updateKitFilename, msgToShow, updateOpt, tmsHost));
        }

        #region GETTERS
        /// <summary>
        /// Each getter returns the last stored result. It is null before that command first
        /// completes, and reconnects or commands of other kinds leave it unchanged; read it after
        /// the matching callback.
        /// </summary>
        public DllResult getDllResult()
        {
            return dllResult;
        }

        public PosWifiOpReqResult getPosWifiOpReqResult()
        {
            return posWifiOpReqResult;
        }

        public TransactionResult getRebootResult()
        {
            return rebootResult;
        }

        public PaymentResult getPaymentResult()
        {
            return paymentResult;
        }

        public DataAcquisitionResult GetDataAcquisitionResult()
        {
            return dataAcquisitionResult;
        }

        /// <summary>
        /// A cancelled interaction that answered null leaves the earlier result here.
        /// </summary>
        public CardInteractionResultExt GetCardInteractionResult()
        {
            return cardInteractionResult;
        }

        public RefundResult getRefundResult()
        {
            return refundResult;
        }

        public PreAuthorizationResult GetPreAuthorizatonResult()
        {
            return preAuthorizatonResult;
        }

        public TotalsResult GetTotalsResult()
        {
            return totalsResult;
        }

        public ReversalResult getReversalResult()
        {
            return reversalResult;
        }

        public CloseSessionResult getCloseSessionResult()
        {
            return closeSessionResult;
        }
        public PosSoftwareUpdateResult getPosSoftwareUpdateResult()
        {
            return posSoftwareUpdateResult;
        }

        /// <summary>
        /// Passes idx unchanged to the plugin.
        /// </summary>
        public long getTIDAbilitation(int idx)
        {
            return posPlugin.getTIDAbilitation(idx);
        }

        public List<TidInfo> getTIDsInfo()
        {
            return posPlugin.getTIDsInfo();
        }

        /// <summary>
        /// Unlike the other forwarding getters this one checks for a plugin: with none it returns
        /// null.
        /// </summary>
        public StatusMessageResult getStatusMessageResult()
        {
            if (posPlugin == null)
                return null;
            return posPlugin.getStatusMessageResult();
        }

        #endregion


    }
}
