/*
 * Contract a POS device plugin implements for the adapter. It covers setup through init and
 * setPosStreamServer, connection handling, and status and identity queries. It also covers
 * operations such as download, payment, reversal, refund, totals, software update and file
 * transfer, each returning its result object directly from the call. connectPos reports only
 * success as a bool, and getConnectionErrorCode is the separate query for a ConnectionErrorCode.
 */
using MobilePosAdapter;
using MPos.ConnectionLayer.Common;
using System.Collections.Generic;

namespace MPos.ConnectionLayer
{
    public interface PosPlugin
    {
        void init();
        void setPosStreamServer(StreamServer streamServer);
        bool connectPos(DeviceIdentifier deviceIdentifier);
        ConnectionErrorCode getConnectionErrorCode();
        void disconnectPos();
        string getPosSoftwareVersion();
        PosInfo getPosInfo();
        PosSwUpdateInfo getSwUpdateInfo();
        bool isServiceOperationReceiptPresent();
        ServiceOperationReceipt getServiceOperationReceipt();
        PosStatus getPosStatus();
        string getPosId();
        string getTerminalId();
        void showPosMenu();
        TransactionResult getLastTransactionResult();
        PosWifiOpReqResult posWifiOpReq(int opOptions, PosWifiAPconn posWifiAPconn);
        DllResult dll(string terminalId, BankHost bankHost, string idtrx, string tidFlags);
        /// <summary>
        /// Amounts are plain ints here, while reverseReactivePayment takes its amount as a string.
        /// </summary>
        PaymentResult payment(string terminalId, int amount, int cashbackAmount, string idtrx, string payTechFilter, string addDataField47, string addDataField48);
        RebootResult reboot(byte[] actionBitmap);
        DataAcquisitionResult DataAcquisition(DataAcquisitionRequest dataAcquisitionRequest);
        CardInteractionResultExt CardInteraction(CardInteractionRequest cardInteractionRequest);
        void onCustomizedPaymentStarted(int amount);
        void onCustomizedPaymentStopped(int result);
        ReversalResult reverseReactivePayment(string terminalId, string paymentIdTrx, string idtrx, string AIIC, string amount, string autCode, string cardPAN, string date, string preAuthCode, string stan, string time, string field47, string field48);
        ReversalResult reversePayment(string terminalId, string paymentIdTrx, string idtrx, string field47, string field48);
        CloseSessionResult closeSession(string terminalId);
        void cancelTransaction();
        PreAuthorizationResult preAuthorization(string terminalId, int amount, string idtrx, int optype, string preAuthCode, string addDataField47, string addDataField48);
        TotalsResult totalsSession(string terminalId, int optype);
        RefundResult refund(string terminalId, int amount, string idtrx);
        /// <summary>
        /// Options arrive as an unsigned int, unlike the int options of posWifiOpReq.
        /// </summary>
        PosSoftwareUpdateResult posSoftwareUpdate(string updateKitFilename, string msgToShow, uint updateOpt, TmsHost tmsHost);
        SendFileToTerminalResult sendFileToTerminal(FileSendRequest fileSendRequest);
        void setUserID(string UserID);
        long getTIDAbilitation(int idx);
        List<TidInfo> getTIDsInfo();
        StatusMessageResult getStatusMessageResult();
        /// <summary>
        /// Paired with getStatusMessageReceivedFlag, so a caller can clear the flag and later poll
        /// it.
        /// </summary>
        void setStatusMessageReceivedFlag(bool statusMessagereceivedFlag);
        bool getStatusMessageReceivedFlag();
    }
}
