/*
 * Wraps a native mobile POS adapter behind async C# calls. Each operation calls an interop
 * function, polls the adapter's current event until the matching completion event appears, and
 * then copies the native result structure into a managed object. Most card operations first read
 * the terminal id into a 100-byte buffer and send it with a fresh transaction id. Transaction ids
 * come from static fields shared by every instance. Payment and PaymentCashback record their id so
 * that the reversal methods can name the payment to undo. A completion event that does not arrive
 * in time surfaces as null or false, not as an exception.
 */
using System;
using System.Threading.Tasks;
using Connection.Layer.Csharp.Lib.src;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Lib
{
    /// <summary>
    /// Disposing releases nothing native and does not call Shutdown, so the adapter must be stopped
    /// separately.
    /// </summary>
    public class JalreraLibApi : IDisposable
    {
        /// <summary>
        /// Starts at -1 so that the first PosSetTransactionId yields "0". Being static, ids keep
        /// rising across all instances for the life of the process.
        /// </summary>
        private static int nextTransactionId = -1;
        /// <summary>
        /// Id of the most recently started operation, as the decimal string passed to native calls.
        /// Every PosSetTransactionId rewrites it.
        /// </summary>
        private static string idtrx = "";
        /// <summary>
        /// Id of the last Payment or PaymentCashback, starting at "0". Reversals and refunds never
        /// change it, so every reversal targets the latest payment.
        /// </summary>
        private static string lastPaymentIdtrx = "0";

        /// <summary>
        /// Pre-increments, then formats: the counter goes from -1 to 0 and idtrx becomes "0", and
        /// the next call gives "1".
        /// </summary>
        private static void PosSetTransactionId()
        {
            idtrx = (++nextTransactionId).ToString();
        }

        /// <summary>
        /// Polls the adapter's single global event every 100 ms and returns true once the loop
        /// condition is satisfied. It returns false after 1000 retries.
        /// </summary>
        private async Task<bool> CheckEvent(MobilePosAdapterEvent eventToCheck, bool checkNotEquals)
        {
            int retryCounter = 0;
            // The first read happens before any delay, so if the adapter already reports the
            // awaited event, the method returns true without waiting.
            int actualEvent = JalreraCLibInterop.MobilePosAdapter_getEvent();

            // With checkNotEquals true, which every caller here passes, the loop runs while the
            // event differs from the target. With false, it waits for the event to move away from
            // the target instead.
            while (checkNotEquals ? (int)eventToCheck != actualEvent : (int)eventToCheck == actualEvent)
            {
                await Task.Delay(100);
                actualEvent = JalreraCLibInterop.MobilePosAdapter_getEvent();
                retryCounter++;

                // 1000 polls at 100 ms each give up after roughly 100 seconds. The false result
                // makes callers return null or false.
                if (retryCounter >= 1000)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns the raw native flag; Startup treats 1 as already started.
        /// </summary>
        public int IsStartedUp()
        {
            return JalreraCLibInterop.MobilePosAdapter_isStartedUp();
        }

        public async Task<bool> Startup()
        {
            // When the adapter is already running, startup and the event wait are skipped, so a
            // second call returns true without restarting it.
            if (JalreraCLibInterop.MobilePosAdapter_isStartedUp() == 1)
            {
                return true;
            }

            // The native call's outcome is not checked; success is judged only by the STARTED
            // event arriving.
            JalreraCLibInterop.MobilePosAdapter_startup();

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STARTED, true))
            {
                return false;
            }

            return true;
        }


        /// <summary>
        /// No event is awaited, so returning says nothing about the adapter having stopped. Reboot
        /// below behaves the same way.
        /// </summary>
        public void Shutdown()
        {
            JalreraCLibInterop.MobilePosAdapter_shutdown();
        }

        public void Reboot()
        {
            JalreraCLibInterop.MobilePosAdapter_reboot();
        }

        /// <summary>
        /// Passes deviceIdentifier to the native connect unchanged. Returns false if POSCONNECTION
        /// is not seen within the polling limit.
        /// </summary>
        public async Task<bool> Connect(int deviceIdentifier)
        {
            JalreraCLibInterop.MobilePosAdapter_connectPos(deviceIdentifier);

            // Connect completes on POSCONNECTION: the status change that startup reports would
            // satisfy a wait for STATUSCHANGED before the terminal is connected. Disconnect
            // completes on whatever status change the adapter reports.
            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION, true))
            {
                return false;
            }

            return true;
        }

        public async Task<bool> Disconnect()
        {
            JalreraCLibInterop.MobilePosAdapter_disconnectPos();

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED, true))
            {
                return false;
            }

            return true;
        }

        public int GetCurrentPos()
        {
            return JalreraCLibInterop.MobilePosAdapter_getCurrentPos();
        }

        /// <summary>
        /// The native call fills the fresh PosInfo passed to it, and the object is returned as
        /// filled, with no event wait.
        /// </summary>
        public PosInfo GetPosInfo()
        {
            var posInfo = new PosInfo();
            JalreraCLibInterop.MobilePosAdapter_getPosInfo(posInfo);
            return posInfo;
        }

        public string GetPosId()
        {
            // Fixed 100-byte buffer that the native side writes into; Helper.BytesToString turns
            // it into the returned string.
            var posIdByteArray = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getPosId(posIdByteArray);
            return Helper.BytesToString(posIdByteArray);
        }

        /// <summary>
        /// Uses the same buffer pattern as GetPosId. The operation methods below repeat this
        /// terminal id read before each request.
        /// </summary>
        public string GetPosTerminalId()
        {
            var posTerminalIdByteArray = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(posTerminalIdByteArray);
            return Helper.BytesToString(posTerminalIdByteArray);
        }

        /// <summary>
        /// Reads the terminal id, takes a new transaction id, sends the request for bankHost with
        /// tidFlags, and waits for DLLCOMPLETED. A null result means the wait ran out.
        /// </summary>
        public async Task<DllResult> Dll(BankHost bankHost, string tidFlags)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            // Consumes an id but leaves lastPaymentIdtrx alone, so a later reversal still targets
            // the last payment.
            PosSetTransactionId();

            JalreraCLibInterop.MobilePosAdapter_dll(terminalId, bankHost, idtrx, tidFlags);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DLLCOMPLETED, true))
            {
                return null;
            }

            // Copies the native result structure into a new managed DllResult. It is read only
            // after DLLCOMPLETED was seen.
            return (DllResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getDllResult(), typeof(DllResult));
        }

        public async Task<PaymentResult> Payment(int amount, int onlineFlag, string addDataField47, string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();
            // Records this payment's id before the request is sent. The id is therefore kept even
            // if the wait times out, and a reversal can still target it.
            lastPaymentIdtrx = idtrx;

            JalreraCLibInterop.MobilePosAdapter_payment(terminalId, amount, idtrx, onlineFlag, addDataField47,
                addDataField48);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED, true))
            {
                return null;
            }

            return (PaymentResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getPaymentResult(), typeof(PaymentResult));
        }

        /// <summary>
        /// Follows the same flow as Payment, adding a separate cashback amount and payTechFilter.
        /// It also records its id as the payment to reverse and completes on the same
        /// PAYMENTCOMPLETED event.
        /// </summary>
        public async Task<PaymentResult> PaymentCashback(int paymentAmount, int paymentCashbackAmount,
            string payTechFilter, string addDataField47, string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();
            lastPaymentIdtrx = idtrx;

            JalreraCLibInterop.MobilePosAdapter_cashback(terminalId, paymentAmount, paymentCashbackAmount, idtrx,
                payTechFilter, addDataField47, addDataField48);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED, true))
            {
                return null;
            }

            return (PaymentResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getPaymentResult(), typeof(PaymentResult));
        }

        /// <summary>
        /// Sends a reversal of the last recorded payment under a new transaction id, then waits for
        /// REVERSALCOMPLETED.
        /// </summary>
        public async Task<ReversalResult> ReversePayment()
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            // The new id is taken before the checks below, so it is consumed even when the method
            // returns null.
            PosSetTransactionId();

            if (int.TryParse(lastPaymentIdtrx, out var lastIdtrx) &&
                int.TryParse(idtrx, out var actualIdtrx))
            {
                // Example: if Payment took "3", lastPaymentIdtrx is "3" and this call takes "4".
                // Since 4 > 3, the reversal of "3" is sent under id "4". If nothing ran before,
                // this call takes "0", and 0 > 0 fails, so it returns null without a native call.
                if (actualIdtrx > lastIdtrx)
                    JalreraCLibInterop.MobilePosAdapter_reversePayment(terminalId, lastPaymentIdtrx, idtrx);
                else
                    return null;
            }
            else
            {
                return null;
            }

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REVERSALCOMPLETED, true))
            {
                return null;
            }

            return (ReversalResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getReversalResult(), typeof(ReversalResult));
        }

        /// <summary>
        /// Uses the same id checks and REVERSALCOMPLETED wait as ReversePayment and adds the two
        /// extra data fields to the native request.
        /// </summary>
        public async Task<ReversalResult> ReversePaymentExt(string addDataField47, string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();

            if (int.TryParse(lastPaymentIdtrx, out var lastIdtrx) &&
                int.TryParse(idtrx, out var actualIdtrx))
            {
                if (actualIdtrx > lastIdtrx)
                    JalreraCLibInterop.MobilePosAdapter_reversePaymentExt(terminalId, lastPaymentIdtrx, idtrx,
                        addDataField47, addDataField48);
                else
                    return null;
            }
            else
            {
                return null;
            }

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REVERSALCOMPLETED, true))
            {
                return null;
            }

            return (ReversalResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getReversalResult(), typeof(ReversalResult));
        }

        /// <summary>
        /// Same as ReversePaymentExt, but it also forwards retroactiveReversalData to the native
        /// reverseReactivePayment call. It likewise targets lastPaymentIdtrx.
        /// </summary>
        public async Task<ReversalResult> RetroactiveReversePayment(RetroactiveReversalData retroactiveReversalData,
            string addDataField47, string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();

            if (int.TryParse(lastPaymentIdtrx, out var lastIdtrx) &&
                int.TryParse(idtrx, out var actualIdtrx))
            {
                if (actualIdtrx > lastIdtrx)
                    JalreraCLibInterop.MobilePosAdapter_reverseReactivePayment(terminalId, lastPaymentIdtrx, idtrx,
                        retroactiveReversalData, addDataField47, addDataField48);
                else
                    return null;
            }
            else
            {
                return null;
            }

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REVERSALCOMPLETED, true))
            {
                return null;
            }

            return (ReversalResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getReversalResult(), typeof(ReversalResult));
        }

        /// <summary>
        /// Takes a new id but, unlike Payment, does not set lastPaymentIdtrx, so the reversal
        /// methods here never target a refund.
        /// </summary>
        public async Task<RefundResult> Refund(int amount)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();

            JalreraCLibInterop.MobilePosAdapter_refund(terminalId, amount, idtrx);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REFUNDCOMPLETED, true))
            {
                return null;
            }

            return (RefundResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getRefundResult(), typeof(RefundResult));
        }

        /// <summary>
        /// PreAuthorization, ClosePreAuthorization and IntegrativeAuthorization all wait on
        /// PREAUTHORIZATIONDCOMPLETED and read the same native result, differing only in the
        /// request sent. None of them updates lastPaymentIdtrx.
        /// </summary>
        public async Task<PreAuthorizationResult> PreAuthorization(int preAuthorizationAmount, string addDataField47,
            string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();

            JalreraCLibInterop.MobilePosAdapter_preAuthorization(terminalId, preAuthorizationAmount, idtrx, addDataField47,
                addDataField48);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PREAUTHORIZATIONDCOMPLETED, true))
            {
                return null;
            }

            return (PreAuthorizationResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getPreAuthorizationResult(), typeof(PreAuthorizationResult));
        }

        /// <summary>
        /// Passes preAuthorizationCode through to the native close request together with a new
        /// transaction id.
        /// </summary>
        public async Task<PreAuthorizationResult> ClosePreAuthorization(int preAuthorizationAmount,
            string preAuthorizationCode, string addDataField47, string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();

            JalreraCLibInterop.MobilePosAdapter_closePreAuthorization(terminalId, preAuthorizationAmount, idtrx,
                preAuthorizationCode, addDataField47, addDataField48);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PREAUTHORIZATIONDCOMPLETED, true))
            {
                return null;
            }

            return (PreAuthorizationResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getPreAuthorizationResult(), typeof(PreAuthorizationResult));
        }

        /// <summary>
        /// Has the same request shape as ClosePreAuthorization but calls the native integrative
        /// authorization instead.
        /// </summary>
        public async Task<PreAuthorizationResult> IntegrativeAuthorization(int preAuthorizationAmount,
            string preAuthorizationCode, string addDataField47, string addDataField48)
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            PosSetTransactionId();

            JalreraCLibInterop.MobilePosAdapter_integrativeAuthorization(terminalId, preAuthorizationAmount, idtrx,
                preAuthorizationCode, addDataField47, addDataField48);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PREAUTHORIZATIONDCOMPLETED, true))
            {
                return null;
            }

            return (PreAuthorizationResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getPreAuthorizationResult(), typeof(PreAuthorizationResult));
        }

        /// <summary>
        /// The three totals queries take no transaction id, so they leave idtrx and the reversal
        /// check untouched. Each completes on TOTALCOMPLETED and returns a TotalResult.
        /// </summary>
        public async Task<TotalResult> LocalTotals()
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);

            JalreraCLibInterop.MobilePosAdapter_localTotals(terminalId);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_TOTALCOMPLETED, true))
            {
                return null;
            }

            return (TotalResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getTotalResult(), typeof(TotalResult));
        }

        public async Task<TotalResult> DailyTotals()
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);

            JalreraCLibInterop.MobilePosAdapter_dailyTotals(terminalId);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_TOTALCOMPLETED, true))
            {
                return null;
            }

            return (TotalResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getTotalResult(), typeof(TotalResult));
        }

        public async Task<TotalResult> HostTotals()
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);

            JalreraCLibInterop.MobilePosAdapter_hostTotals(terminalId);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_TOTALCOMPLETED, true))
            {
                return null;
            }

            return (TotalResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getTotalResult(), typeof(TotalResult));
        }

        /// <summary>
        /// Forwards the caller's request as is, adding neither a terminal id nor a transaction id.
        /// </summary>
        public async Task<CardInteractionResult> CardInteractionRequest(CardInteractionRequest request)
        {
            JalreraCLibInterop.MobilePosAdapter_cardInteractionRequest(request);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CARDINTERACTIONCOMPLETED, true))
            {
                return null;
            }

            return (CardInteractionResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getCardInteractionResult(), typeof(CardInteractionResult));
        }

        /// <summary>
        /// Reports only whether CLOSESESSIONCOMPLETED arrived; no result structure is read.
        /// </summary>
        public async Task<bool> CloseSession()
        {
            var terminalIdByte = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getTerminalId(terminalIdByte);
            var terminalId = Helper.BytesToString(terminalIdByte);
            JalreraCLibInterop.MobilePosAdapter_closeSession(terminalId);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CLOSESESSIONCOMPLETED, true))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Like CardInteractionRequest, forwards the request without a terminal or transaction id,
        /// then waits for DATAACQUISITIONCOMPLETED.
        /// </summary>
        public async Task<DataAcquisitionResult> DataAcquisition(DataAcquisitionRequest dataAcquisitionRequest)
        {
            JalreraCLibInterop.MobilePosAdapter_dataAcquisition(dataAcquisitionRequest);

            if (!await CheckEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DATAACQUISITIONCOMPLETED, true))
            {
                return null;
            }

            return (DataAcquisitionResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getDataAcquisitionResult(), typeof(DataAcquisitionResult));
        }

        /// <summary>
        /// Reads the native last-transaction result at once, without sending a request or waiting
        /// for an event.
        /// </summary>
        public TransactionResult GetLastTransaction()
        {
            return (TransactionResult)System.Runtime.InteropServices.Marshal.PtrToStructure(
                JalreraCLibInterop.MobilePosAdapter_getLastTransactionResult(), typeof(TransactionResult));
        }

        /// <summary>
        /// Returns right away, with no event awaited here.
        /// </summary>
        public void CancelTransaction()
        {
            JalreraCLibInterop.MobilePosAdapter_cancelTransaction();
        }

        /// <summary>
        /// Passes the value straight to the adapter; nothing is stored on the C# side.
        /// </summary>
        public void SetUserId(string newUserId)
        {
            JalreraCLibInterop.MobilePosAdapter_setUserID(newUserId);
        }

        /// <summary>
        /// Uses the same 100-byte buffer pattern as GetPosId, as does GeSoftwareVersion below.
        /// </summary>
        public string GePosSoftwareVersion()
        {
            var posSoftwareVersionByteArray = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getPosSoftwareVersion(posSoftwareVersionByteArray);
            return Helper.BytesToString(posSoftwareVersionByteArray);
        }

        public string GeSoftwareVersion()
        {
            var softwareVersionByteArray = new byte[100];
            JalreraCLibInterop.MobilePosAdapter_getSoftwareVersion(softwareVersionByteArray);
            return Helper.BytesToString(softwareVersionByteArray);
        }

        public void ShowPosMenu()
        {
            JalreraCLibInterop.MobilePosAdapter_showPosMenu();
        }

        /// <summary>
        /// Casts the raw event number to MobilePosAdapterEvent and returns its string form from
        /// EnumHelper.StringValueOf. This is the same value that CheckEvent polls.
        /// </summary>
        public string GetPosEvent()
        {
            var posEvent = JalreraCLibInterop.MobilePosAdapter_getEvent();
            return EnumHelper.StringValueOf((MobilePosAdapterEvent)posEvent);
        }

        /// <summary>
        /// Applies the same conversion to the adapter's status via MobilePosStatus.
        /// </summary>
        public string GetPosStatus()
        {
            var posStatus = JalreraCLibInterop.MobilePosAdapter_getPosStatus();
            return EnumHelper.StringValueOf((MobilePosStatus)posStatus);
        }

        /**
         * \fn      Dispose()
         * \brief    Implements the dispose. 
         */
        public void Dispose()
        {
            // Runs the managed cleanup path in Dispose(bool).
            Dispose(true);
            // Standard dispose pattern: tells the GC that no finalizer work remains for this
            // object.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Derived classes override this to release their own resources. The base holds none, so
        /// the disposing branch is empty and the static ids and the native adapter stay as they
        /// are.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
            }
        }
    }
}
