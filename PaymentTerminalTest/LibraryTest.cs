using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using MPosServer.Gateway;
using DeviceType = MPos.ConnectionLayer.DeviceType;
using OperationType = MPos.ConnectionLayer.OperationType;
using PosStatusCode = MPos.ConnectionLayer.PosStatusCode;
using TransactionResultCode = MPos.ConnectionLayer.TransactionResultCode;

namespace PaymentTerminalTest
{
    /// <summary>
    /// The C# library (JalreraLibApi over the native MobilePosAdapterCLib) against the in-process
    /// gateway, with the terminal stand-in (device 1) behind it.
    /// </summary>
    [TestClass]
    public class LibraryTest
    {
        /// <summary>
        /// Starts up and connects the terminal unless it is connected, then leaves the gateway to
        /// the library. The status change that follows a connection comes up to a second later: it
        /// is let come and dropped, so that no stale event completes a wait of the library.
        /// </summary>
        private static JalreraLibApi connectTerminal()
        {
            // The client is disposed before the library is returned, so the library issues its
            // requests alone.
            using (GatewayClient client = new GatewayClient())
            {
                // A reconnect is needed if the adapter is down, another device is current, or the
                // status is not operative. DEVICE_TYPE_JALRERA_D200 is the device that connecting
                // device 1 yields, as the startup test asserts.
                if (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP) == 0
                    || client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS) != (int)DeviceType.DEVICE_TYPE_JALRERA_D200
                    || client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS) != (int)PosStatusCode.POS_STATUS_OPERATIVE)
                {
                    GatewayTest.connect(client, 1);
                }
                // connect may return before the status settles, and the shortcut above never
                // waits, so operative status is awaited here for up to 10 s.
                DateTime end = DateTime.Now.AddSeconds(10);
                while (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS) != (int)PosStatusCode.POS_STATUS_OPERATIVE)
                {
                    Assert.IsTrue(DateTime.Now < end, "terminal not operative");
                    Thread.Sleep(100);
                }
                // This gives a status-change event that is still on its way a moment to arrive, so
                // the drain below removes it too.
                Thread.Sleep(100);
                while (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT) != (int)MPos.ConnectionLayer.MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_NONE)
                {
                }
            }
            return new JalreraLibApi();
        }

        private static string receiptText(TransactionResult result)
        {
            // Only the first numReceiptRows rows are joined; rows after that count are not read.
            return string.Join("\n", result.receipt.rows.Take(result.receipt.numReceiptRows).Select(row => row.text));
        }

        /// <summary>The approval code the stand-in computes from the STAN and the amount.</summary>
        private static string approvalCode(TransactionResult result, int amount)
        {
            // The multiplication is done in long because a six-digit STAN times 7919 exceeds int.
            // Example: STAN "000012" and amount 1234 give 12·7919 + 1234 = 96262, formatted as
            // "096262".
            return ((int.Parse(result.stan) * 7919L + amount) % 1000000).ToString("D6");
        }

        private static void assertPerformed(TransactionResult result, OperationType operationType)
        {
            Assert.AreEqual((int)operationType, result.operationType);
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, result.transactionResult);
            Assert.AreEqual(TestHost.TID, result.terminalId);
        }

        [TestMethod]
        public async Task startUpConnectAndReadTheTerminalInformation()
        {
            JalreraLibApi api = connectTerminal();
            // already started: true at once
            Assert.IsTrue(await api.Startup());
            Assert.AreEqual(1, api.IsStartedUp());
            Assert.AreEqual("POS_STATUS_OPERATIVE", api.GetPosStatus());

            Assert.IsTrue(await api.Disconnect());
            // The status reads as disconnected at once, while the device itself is released later,
            // as the loop below waits for.
            Assert.AreEqual("POS_STATUS_DISCONNECTED", api.GetPosStatus());
            // the connection keeper lets the device go within its 5 s sleep
            DateTime end = DateTime.Now.AddSeconds(10);
            while (api.GetCurrentPos() != -1)
            {
                Assert.IsTrue(DateTime.Now < end, "device not released");
                await Task.Delay(100);
            }
            Assert.IsTrue(await api.Connect(1));
            // the status follows with its own event
            end = DateTime.Now.AddSeconds(10);
            // Connect resolves before the status is operative; GetPosEvent is polled because the
            // status change comes as a separate event.
            while (api.GetPosEvent() != "MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED")
            {
                Assert.IsTrue(DateTime.Now < end, "no status change");
                await Task.Delay(100);
            }
            Assert.AreEqual("POS_STATUS_OPERATIVE", api.GetPosStatus());

            Assert.AreEqual((int)DeviceType.DEVICE_TYPE_JALRERA_D200, api.GetCurrentPos());
            Assert.AreEqual("MPAY-" + TestHost.SERIAL, api.GetPosId());
            Assert.AreEqual(TestHost.TID, api.GetPosTerminalId());
            Assert.AreEqual(TestHost.SOFTWARE_VERSION, api.GePosSoftwareVersion());
            // The gateway runs in this process, so the library's version must equal what the
            // adapter singleton reports directly.
            Assert.AreEqual(MPos.ConnectionLayer.MobilePosAdapter.getInstance().getSoftwareVersion(), api.GeSoftwareVersion());
            PosInfo info = api.GetPosInfo();
            Assert.AreEqual(TestHost.SOFTWARE_VERSION, info.softwareRelease);
            Assert.AreEqual("MT" + TestHost.SERIAL, info.matricola);
            Assert.AreEqual(1, info.numTids);
            Assert.AreEqual(TestHost.TID, info.tids[0].tid);
            Assert.AreEqual("978", info.tids[0].currency);
        }

        /// <summary>
        /// The adapter is shut down and started again once it has stopped; the terminal is
        /// connected again afterwards for the tests that follow.
        /// </summary>
        [TestMethod]
        public async Task shutDownAndStartUpAgain()
        {
            JalreraLibApi api = connectTerminal();
            // Shutdown is not awaited; IsStartedUp drops to 0 at once, while STOPPED arrives
            // later, within the 15 s below.
            api.Shutdown();
            Assert.AreEqual(0, api.IsStartedUp());
            DateTime end = DateTime.Now.AddSeconds(15);
            while (api.GetPosEvent() != "MOBILE_POS_ADAPTER_EVENT_STOPPED")
            {
                Assert.IsTrue(DateTime.Now < end, "adapter not stopped");
                await Task.Delay(100);
            }
            Assert.IsTrue(await api.Startup());
            Assert.AreEqual(1, api.IsStartedUp());
            // Reconnects device 1 so that the tests after this one do not find the adapter down.
            Assert.IsTrue(await api.Connect(1));
            Assert.AreEqual("MPAY-" + TestHost.SERIAL, api.GetPosId());
        }

        [TestMethod]
        public async Task paymentLastTransactionAndReversals()
        {
            JalreraLibApi api = connectTerminal();
            PaymentResult payment = await api.Payment(1234, 1, "", "");
            assertPerformed(payment.responseBase, OperationType.OPERATION_TYPE_PAYMENT);
            Assert.AreEqual(1234, payment.amount);
            Assert.AreEqual(approvalCode(payment.responseBase, 1234), payment.approvalCode);
            // The amount is in cents and printed with a decimal comma: 1234 shows as 12,34.
            StringAssert.Contains(receiptText(payment.responseBase), "EUR 12,34");

            // The last transaction must be the payment just made, with the same transaction id and
            // STAN.
            TransactionResult last = api.GetLastTransaction();
            Assert.AreEqual((int)OperationType.OPERATION_TYPE_PAYMENT, last.operationType);
            Assert.AreEqual(payment.responseBase.transactionId, last.transactionId);
            Assert.AreEqual(payment.responseBase.stan, last.stan);

            // Reverses the last payment, so the reversal carries its amount 1234.
            ReversalResult reversal = await api.ReversePayment();
            assertPerformed(reversal.responseBase, OperationType.OPERATION_TYPE_REVERSAL);
            Assert.AreEqual(1234, reversal.amount);

            // cashback with a debit card allowed, reversed with the additional data fields
            PaymentResult cashback = await api.PaymentCashback(2000, 500, "E800", "", "");
            assertPerformed(cashback.responseBase, OperationType.OPERATION_TYPE_PAYMENT);
            Assert.AreEqual(2000, cashback.amount);
            Assert.AreEqual(500, cashback.cashbackAmount);
            // 2000 plus 500 cashback gives 2500 cents, printed as 25,00, so the receipt shows the
            // sum.
            StringAssert.Contains(receiptText(cashback.responseBase), "EUR 25,00");
            reversal = await api.ReversePaymentExt("0102", "A1B2");
            assertPerformed(reversal.responseBase, OperationType.OPERATION_TYPE_REVERSAL);
            // ReversePaymentExt reverses the cashback payment, reporting its base amount 2000
            // without the cashback.
            Assert.AreEqual(2000, reversal.amount);

            // a payment named by its STAN, amount and approval code
            payment = await api.Payment(4321, 1, "", "");
            assertPerformed(payment.responseBase, OperationType.OPERATION_TYPE_PAYMENT);
            RetroactiveReversalData data = new RetroactiveReversalData();
            data.cardPAN = "40000";
            data.AIIC = "00000000010";
            data.amount = "4321";
            data.STAN = payment.responseBase.stan;
            data.autCode = payment.approvalCode;
            data.date = payment.responseBase.transactionDate;
            data.time = "1200";
            data.preAuthCode = "";
            reversal = await api.RetroactiveReversePayment(data, "", "");
            assertPerformed(reversal.responseBase, OperationType.OPERATION_TYPE_REVERSAL);
            Assert.AreEqual(4321, reversal.amount);
        }

        [TestMethod]
        public async Task paymentTheTerminalDenies()
        {
            JalreraLibApi api = connectTerminal();
            PaymentResult payment = await api.Payment(1299, 1, "", "");
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_DENIED, payment.responseBase.transactionResult);
            Assert.AreEqual(1299, payment.amount);
            StringAssert.Contains(receiptText(payment.responseBase), "DENIED");
        }

        [TestMethod]
        public async Task preAuthorizationIntegrativeAndClosing()
        {
            JalreraLibApi api = connectTerminal();
            PreAuthorizationResult opened = await api.PreAuthorization(5000, "", "");
            assertPerformed(opened.responseBase, OperationType.OPERATION_TYPE_PRE_AUTHORIZATION);
            // optype is 1 for the opening, 2 for the integrative authorization and 3 for the
            // closing, as the asserts below check.
            Assert.AreEqual(1, opened.optype);
            Assert.AreEqual(5000, opened.amount);
            // The code is "PA" plus six digits of STAN·48271 + amount, mod 1000000. Example: STAN
            // 12 and 5000 give 579252 + 5000 = 584252, so "PA584252".
            Assert.AreEqual("PA" + ((int.Parse(opened.responseBase.stan) * 48271L + 5000) % 1000000).ToString("D6"), opened.preAuthorizationCode);

            PreAuthorizationResult integrated = await api.IntegrativeAuthorization(1500, opened.preAuthorizationCode, "", "");
            assertPerformed(integrated.responseBase, OperationType.OPERATION_TYPE_PRE_AUTHORIZATION);
            Assert.AreEqual(2, integrated.optype);
            Assert.AreEqual(1500, integrated.amount);
            // The integrative authorization keeps the opening's code, which the closing then uses.
            Assert.AreEqual(opened.preAuthorizationCode, integrated.preAuthorizationCode);

            // the closing may take the whole authorized total, 5000 + 1500
            PreAuthorizationResult closed = await api.ClosePreAuthorization(6500, opened.preAuthorizationCode, "", "");
            assertPerformed(closed.responseBase, OperationType.OPERATION_TYPE_PRE_AUTHORIZATION);
            Assert.AreEqual(3, closed.optype);
            Assert.AreEqual(6500, closed.amount);
        }

        private static async Task<TotalResult[]> totals(JalreraLibApi api)
        {
            // Each total is awaited in turn, so indexes 0, 1, 2 are local, daily and host, as the
            // TotalResulType check i + 1 confirms.
            return new TotalResult[] { await api.LocalTotals(), await api.DailyTotals(), await api.HostTotals() };
        }

        /// <summary>
        /// A refund shows in the local (1), daily (2) and host (3) totals; closing the session
        /// empties the local ones and leaves the daily ones.
        /// </summary>
        [TestMethod]
        public async Task refundTotalsAndCloseSession()
        {
            JalreraLibApi api = connectTerminal();
            TotalResult[] before = await totals(api);

            RefundResult refund = await api.Refund(750);
            assertPerformed(refund.responseBase, OperationType.OPERATION_TYPE_REFUND);
            Assert.AreEqual(750, refund.amount);

            // Picks the acquirer entry by name: 0 when the refund's acquirer is the first one
            // listed in the local totals, otherwise 1.
            int acquirer = refund.acquirerName == before[0].Acquirer[0].acquirerName ? 0 : 1;
            TotalResult[] after = await totals(api);
            for (int i = 0; i < 3; i++)
            {
                assertPerformed(after[i].responseBase, OperationType.OPERATION_TYPE_TOTALS);
                Assert.AreEqual(i + 1, after[i].TotalResulType);
                // Each kind of total grows by exactly the refund, 750 in amount and 1 in count,
                // for that acquirer.
                Assert.AreEqual(before[i].Acquirer[acquirer].CreditRefundsTotals + 750, after[i].Acquirer[acquirer].CreditRefundsTotals);
                Assert.AreEqual(before[i].Acquirer[acquirer].CreditRefundsNumber + 1, after[i].Acquirer[acquirer].CreditRefundsNumber);
            }

            Assert.IsTrue(await api.CloseSession());
            // CloseSession leaves its own transaction result, which replaces the refund as the
            // last transaction.
            TransactionResult last = api.GetLastTransaction();
            Assert.AreEqual((int)OperationType.OPERATION_TYPE_CLOSESESSION, last.operationType);
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, last.transactionResult);
            TotalResult[] closed = await totals(api);
            // After closing, the local count is 0 and the daily total is unchanged since the
            // refund.
            Assert.AreEqual(0, closed[0].Acquirer[acquirer].CreditRefundsNumber);
            Assert.AreEqual(after[1].Acquirer[acquirer].CreditRefundsTotals, closed[1].Acquirer[acquirer].CreditRefundsTotals);
        }

        [TestMethod]
        public async Task parameterDownload()
        {
            JalreraLibApi api = connectTerminal();
            BankHost host = new BankHost();
            host.ipAddress = "127.0.0.1";
            host.tcpPort = 5001;
            host.gtId = "000001";
            host.gprsAPN = "";
            host.gprsUserName = "";
            host.gprsPassword = "";
            host.personalizationId = "";
            DllResult dll = await api.Dll(host, "0000");
            Assert.AreEqual((int)OperationType.OPERATION_TYPE_DLL, dll.responseBase.operationType);
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, dll.responseBase.transactionResult);
            StringAssert.Contains(receiptText(dll.responseBase), "HOST 127.0.0.1:5001");
            StringAssert.Contains(dll.acquirerList, TestHost.TID);
            // The terminal id is unchanged by the download and still matches the acquirer list.
            Assert.AreEqual(TestHost.TID, api.GetPosTerminalId());
        }

        [TestMethod]
        public async Task cardInteractionAndDataAcquisition()
        {
            JalreraLibApi api = connectTerminal();
            CardInteractionRequest request = new CardInteractionRequest();
            request.cardInteractionCommand = "ATBO";
            request.apduCommand = "00A4040007A0000000031010";
            request.iccOption = 1;
            CardInteractionResult card = await api.CardInteractionRequest(request);
            // The command name is echoed back; resultCode 0 is success.
            Assert.AreEqual("ATBO", card.cardInteractionCommand);
            Assert.AreEqual(0, card.resultCode);
            // the answer to SELECT names the selected application
            Assert.AreEqual("6F098407A00000000310109000", card.response);

            DataAcquisitionRequest acquisition = new DataAcquisitionRequest();
            acquisition.actionValue = 5;
            acquisition.timeout = 30;
            DataAcquisitionResult data = await api.DataAcquisition(acquisition);
            Assert.AreEqual(0, data.result);
            Assert.AreEqual(5, data.actionValue);
            // The prefix holds the action value 5 as three digits.
            StringAssert.StartsWith(data.data, "ACQ005-");
        }

        /// <summary>The user id goes out with the next request: the terminal prints it on the receipt.</summary>
        [TestMethod]
        public async Task userIdMenuAndReboot()
        {
            JalreraLibApi api = connectTerminal();
            api.SetUserId("CASHIER7");
            try
            {
                PaymentResult payment = await api.Payment(310, 1, "", "");
                StringAssert.Contains(receiptText(payment.responseBase), "OPERATOR CASHIER7");
            }
            finally
            {
                // Reset in finally so that the following tests' receipts do not carry the operator
                // line, even if the assert fails.
                api.SetUserId("");
            }

            api.ShowPosMenu();
            api.Reboot();
            DateTime end = DateTime.Now.AddSeconds(30);
            // The reboot is only requested; its completion is polled for up to 30 s.
            while (api.GetPosEvent() != "MOBILE_POS_ADAPTER_EVENT_REBOOTCOMPLETED")
            {
                Assert.IsTrue(DateTime.Now < end, "no reboot completion");
                await Task.Delay(100);
            }
        }

        /// <summary>An amount ending in 96 keeps the terminal waiting for the card until the cancel.</summary>
        [TestMethod]
        public async Task cancelTransaction()
        {
            JalreraLibApi api = connectTerminal();
            // Not awaited: the amount ending in 96 keeps the payment open, so the task is
            // completed only by the cancel.
            Task<PaymentResult> pending = api.Payment(1096, 1, "", "");
            DateTime end = DateTime.Now.AddSeconds(10);
            // Cancel is sent only after the status shows an operation in progress, so it reaches a
            // running payment instead of arriving before one starts.
            while (api.GetPosStatus() != "POS_STATUS_OPERATION_IN_PROGRESS")
            {
                Assert.IsTrue(DateTime.Now < end, "payment did not start");
                await Task.Delay(50);
            }
            api.CancelTransaction();
            PaymentResult payment = await pending;
            // The cancelled payment resolves with aborted by user and still reports its amount.
            Assert.AreEqual((int)TransactionResultCode.RESULT_ABORTED_BY_USER, payment.responseBase.transactionResult);
            Assert.AreEqual(1096, payment.amount);
        }
    }
}
