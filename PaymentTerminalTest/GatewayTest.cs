/*
 * Tests the gateway's command list end to end through GatewayClient, with the stub plugin as
 * device 0. connect is also used by the library tests to bring a device up from any state: start
 * up if needed, disconnect, wait for release, clear the event queue, connect, then wait for the
 * connection and status events. The other tests send raw structs and check replies, or their
 * absence.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace PaymentTerminalTest
{
    /// <summary>
    /// The gateway's command list over TCP, with the connection layer's built-in PosStubPlugin
    /// (device 0) behind it.
    /// </summary>
    [TestClass]
    public class GatewayTest
    {
        /// <summary>Starts the adapter and connects the given device; returns when it is connected.</summary>
        public static void connect(GatewayClient client, int device)
        {
            // ISSTARTEDUP gives 0 or 1 through callForInt; startup is only requested, and its
            // event only awaited, when the adapter is not started.
            if (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP) == 0)
            {
                client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_STARTUP);
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STARTED);
            }
            // Sent even when nothing is connected, so every call leaves from the same released
            // state whatever the previous test did.
            client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT);
            // the connection keeper lets the device go within its 5 s sleep: a connect before that
            // finds it still running, and it stays running beside the next one
            while (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS) != -1
                || client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS) != (int)PosStatusCode.POS_STATUS_DISCONNECTED)
            {
                System.Threading.Thread.Sleep(100);
            }
            // Drains the queue until the first NONE. Otherwise a stale POSCONNECTION or
            // STATUSCHANGED would end the waits below before the new connection exists.
            while (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT) != (int)MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_NONE)
            {
            }
            ConnectCommand.ConnectCommandStruct connect = new ConnectCommand.ConnectCommandStruct();
            connect.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CONNECT);
            connect.deviceType = device;
            // 1 is the reply that the connect request was taken. The connection itself is reported
            // by the events awaited next.
            Assert.AreEqual(1, client.callForInt(connect));
            // POSCONNECTION is awaited before STATUSCHANGED because waitEvent discards every other
            // event; the reverse order would drop the connection event.
            client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION);
            // the status poll turns it operative within a second
            client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED);
        }

        public static PaymentCommand.PaymentCommandStruct payment(int amount, string transactionId)
        {
            // Every string field is given a value; only amount and transactionId vary between
            // callers.
            PaymentCommand.PaymentCommandStruct request = new PaymentCommand.PaymentCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_PAYMENT);
            request.amount = amount;
            request.transactionId = transactionId;
            request.onlineFlag = 1;
            request.payTechFilter = "";
            request.terminalId = "";
            request.addDataField47 = "";
            request.addDataField48 = "";
            return request;
        }

        [TestMethod]
        public void paymentThroughTheStubPlugin()
        {
            using (GatewayClient client = new GatewayClient())
            {
                connect(client, 0);
                Assert.AreEqual(1, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP));
                // Amount 1 with id GW-1. The reply 1 only says the payment was accepted; the
                // result is read after the completion event.
                Assert.AreEqual(1, client.callForInt(payment(1, "GW-1")));
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED);

                // GETTRANSACTIONRESULT is read as a payment result: send reads exactly
                // SizeOf(PaymentResultStruct) bytes, which must match the struct sent back for a
                // payment.
                GetPaymentResultCommand.PaymentResultStruct result =
                    client.call<GetPaymentResultCommand.PaymentResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT);
                Assert.AreEqual((int)OperationType.OPERATION_TYPE_PAYMENT, result.transactionResultBase.operationType);
                Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, result.transactionResultBase.transactionResult);
                Assert.AreEqual(1, result.amount);
            }
        }

        [TestMethod]
        public void requestsTheGatewayDoesNotTakeGetNoReplyAndLeaveNothingBehind()
        {
            using (GatewayClient client = new GatewayClient())
            {
                // shorter than its struct
                Assert.IsNull(client.send(GatewayClient.toBytes(GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_PAYMENT)), 8, 1000));
                // no command has this type
                Assert.IsNull(client.send(GatewayClient.toBytes(GatewayClient.header((CommandType)999)), 8, 1000));
                // shorter than a header
                Assert.IsNull(client.send(new byte[] { 10 }, 8, 1000));
                // After three unanswered requests, each followed by a reconnect inside send, a
                // normal request still gets its reply. The expected 1 requires the adapter to be
                // started already when this test runs.
                Assert.AreEqual(1, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP));
            }
        }

        [TestMethod]
        public void resultsAskedBeforeAnyOperationAreEmpty()
        {
            // Sends nothing; it checks only what TestHost holds: no operation type, no current
            // device (-1), and an empty card-interaction result.
            Assert.AreEqual(0, TestHost.firstTransactionResult.operationType);
            Assert.AreEqual(-1, TestHost.firstCurrentPos);
            Assert.AreEqual(0, TestHost.firstCardInteractionResult.resultCode);
            Assert.IsTrue(string.IsNullOrEmpty(TestHost.firstCardInteractionResult.atr));
        }
    }
}
