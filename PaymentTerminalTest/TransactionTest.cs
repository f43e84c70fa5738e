/*
 * Drives each transaction kind through the gateway and checks the results the TerminalStub
 * produces for it. Every request follows the same path in result<T>: send the request, wait for
 * its completion event, then fetch GETTRANSACTIONRESULT as the matching struct. The class connects
 * device 1 once; each test then gets a fresh client and an empty event queue. The checks in
 * performed, receipt and extended are shared, and they compare receipt rows and derived
 * identifiers with the request. Tests that need exact totals close the session first, because the
 * stub's totals carry over between tests.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MobilePosAdapterServer;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace PaymentTerminalTest
{
    /// <summary>
    /// Transactions through the gateway against the terminal stand-in (device 1): each request, its
    /// completion event, then its result command (112, or 109 for the last transaction).
    /// </summary>
    [TestClass]
    public class TransactionTest
    {
        /// <summary>
        /// A fresh client for each test, created in open and disposed in close.
        /// </summary>
        private GatewayClient client;

        [ClassInitialize]
        public static void connectTerminal(TestContext context)
        {
            // This client only connects device 1 and is then disposed; the per-test clients do not
            // connect again.
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
            }
        }

        /// <summary>
        /// Each test starts with no event left in the queue, once the status frame that follows the
        /// last result has freed the terminal (a result can reach the client before it).
        /// </summary>
        [TestInitialize]
        public void open()
        {
            // The wait comes before the drain: a status frame that arrives after the queue was
            // emptied would leave an event for the next test to trip over.
            Thread.Sleep(300);
            client = new GatewayClient();
            // Each GETEVENT call takes one event off the queue, so the empty loop keeps going
            // until the NONE answer shows the queue is empty.
            while (client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT) != (int)MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_NONE)
            {
            }
        }

        [TestCleanup]
        public void close()
        {
            client.Dispose();
        }

        // ------------------------------------------------------------------ requests

        private T result<T>(object request, MobilePosAdapterEvent completed)
        {
            // The request has to be accepted (1) first. Fetching the result before the completion
            // event arrives would return the previous operation's result.
            Assert.AreEqual(1, client.callForInt(request));
            client.waitEvent(completed);
            return client.call<T>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT);
        }

        private GetPaymentResultCommand.PaymentResultStruct pay(int amount, string transactionId, string filter = "", int cashback = 0, int onlineFlag = 1)
        {
            // onlineFlag defaults to 1; the totals and close-session tests pass 0 to make a
            // payment that stays local until notified.
            PaymentCommand.PaymentCommandStruct request = GatewayTest.payment(amount, transactionId);
            request.payTechFilter = filter;
            request.cahbackAmount = cashback;
            request.onlineFlag = onlineFlag;
            return result<GetPaymentResultCommand.PaymentResultStruct>(request, MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED);
        }

        private static ReversePaymentCommand.ReversePaymentCommandStruct reversal(string paymentIdTrx, string transactionId, string field47, string field48)
        {
            ReversePaymentCommand.ReversePaymentCommandStruct request = new ReversePaymentCommand.ReversePaymentCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_REVERSEPAYMENT);
            request.terminalId = "";
            request.paymentIdTrx = paymentIdTrx;
            request.transactionId = transactionId;
            request.addDataField47 = field47;
            request.addDataField48 = field48;
            return request;
        }

        private GetReversalResultCommand.ReversalResultStruct reverse(object request)
        {
            return result<GetReversalResultCommand.ReversalResultStruct>(request, MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REVERSALCOMPLETED);
        }

        private static RefundCommand.RefundCommandStruct refund(int amount, string transactionId)
        {
            RefundCommand.RefundCommandStruct request = new RefundCommand.RefundCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_REFUND);
            request.terminalId = "";
            request.amount = amount;
            request.transactionId = transactionId;
            return request;
        }

        /// <summary>
        /// The tests pass optype 1 to open a pre-authorization, 2 to add to it and 3 to close it.
        /// The later two pass the code returned by the opening call.
        /// </summary>
        private GetPreAuthResultCommand.PreAuthResultStruct preAuthorize(int optype, int amount, string code, string transactionId, string field47 = "", string field48 = "")
        {
            PreAuthorizationCommand.PreAutorizationCommandStruct request = new PreAuthorizationCommand.PreAutorizationCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_PRE_AUTHORIZATION);
            request.terminalId = "";
            request.amount = amount;
            request.optype = optype;
            request.preAuthorizationCode = code;
            request.transactionId = transactionId;
            request.addDataField47 = field47;
            request.addDataField48 = field48;
            return result<GetPreAuthResultCommand.PreAuthResultStruct>(request, MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PREAUTHORIZATIONDCOMPLETED);
        }

        private GetTotalResultCommand.TotalResultStruct totals(int optype)
        {
            TotalsSessionCommand.TotalsSessionCommandStruct request = new TotalsSessionCommand.TotalsSessionCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_TOTALS_SESSION);
            request.terminalId = "";
            request.optype = optype;
            return result<GetTotalResultCommand.TotalResultStruct>(request, MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_TOTALCOMPLETED);
        }

        private GetCloseSessionResultCommand.CloseSessionResultStruct closeSession()
        {
            CloseSessionCommand.CloseSessionCommandStruct request = new CloseSessionCommand.CloseSessionCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CLOSESESSION);
            request.terminalId = "";
            return result<GetCloseSessionResultCommand.CloseSessionResultStruct>(request, MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CLOSESESSIONCOMPLETED);
        }

        private static DllCommand.DllCommandStruct dll(string terminalId, int gtIndex, string ipAddress, int port)
        {
            DllCommand.DllCommandStruct request = new DllCommand.DllCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DLL);
            request.terminalId = terminalId;
            request.bankHost.hostConnectionType = (int)HostConnectionType.HOST_CONNECTION_TYPE_TCP;
            request.bankHost.ipAddress = ipAddress;
            request.bankHost.tcpPort = port;
            request.bankHost.hostTransportProtocol = (int)HostTransportProtocol.HOST_TRANSPORT_PROTOCOL_IP_HEADER;
            // The DLL test expects this id on the receipt zero-padded to six digits, as "GT ID
            // 000042".
            request.bankHost.gtId = "42";
            request.bankHost.gprsAPN = "";
            request.bankHost.gprsUserName = "";
            request.bankHost.gprsPassword = "";
            request.bankHost.tlsCertificateId = -1;
            request.bankHost.personalizationId = "";
            request.bankHost.gtIndex = gtIndex;
            request.idtrx = "TX-DLL";
            request.tidFlags = "0001";
            return request;
        }

        /// <summary>
        /// Runs the request and waits until the stand-in logs a line holding the text; the stand-in
        /// logs a frame before it sends it, so the host gets a moment to read it.
        /// </summary>
        private static void terminalLogs(string text, Action request)
        {
            using (ManualResetEventSlim seen = new ManualResetEventSlim())
            {
                // Runs on the process's output-reading thread, which is why a ManualResetEventSlim
                // carries the match back to the test thread. A null Data is skipped.
                DataReceivedEventHandler handler = (sender, line) =>
                {
                    if (line.Data != null && line.Data.Contains(text)) seen.Set();
                };
                // The handler is attached before the request is run, so a log line written at once
                // is not lost. It is detached in finally so that handlers from earlier tests do
                // not pile up on the shared process.
                TestHost.terminal.OutputDataReceived += handler;
                try
                {
                    request();
                    Assert.IsTrue(seen.Wait(30000), "the terminal stand-in never logged: " + text);
                    Thread.Sleep(500);
                }
                finally
                {
                    TestHost.terminal.OutputDataReceived -= handler;
                }
            }
        }

        // ------------------------------------------------------------------ checks

        private static string money(int cents)
        {
            // Formats cents the way the stub's receipts print them: 1234 becomes "EUR 12,34", 2500
            // becomes "EUR 25,00", and 5 becomes "EUR 0,05".
            return "EUR " + (cents / 100) + "," + (cents % 100).ToString("D2");
        }

        /// <summary>The receipt rows, all of them; each must have its text.</summary>
        private static string[] receipt(GetTransactionResultCommand.TransactionResultStruct result)
        {
            Assert.AreEqual(1, result.isReceiptPresent);
            // Only the first numReceiptRows entries of the rows array count; the entries after
            // them are ignored.
            string[] rows = result.receipt.rows.Take(result.receipt.numReceiptRows).Select(row => row.text).ToArray();
            Assert.IsTrue(rows.Length > 0 && rows.All(text => !string.IsNullOrEmpty(text)), "rows: " + string.Join("|", rows));
            return rows;
        }

        /// <summary>Performed, with the request's id, and a whole receipt that shows the amount and the STAN.</summary>
        private static void performed(GetTransactionResultCommand.TransactionResultStruct result, OperationType type, string transactionId, int amount)
        {
            Assert.AreEqual((int)type, result.operationType);
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, result.transactionResult);
            Assert.AreEqual(transactionId, result.transactionId);
            string[] rows = receipt(result);
            // The STAN is taken from the result itself, so this checks that the receipt matches
            // the result, not a value fixed in advance.
            Assert.IsTrue(rows.Any(row => row.Contains("STAN " + result.stan)), string.Join("|", rows));
            Assert.IsTrue(rows.Any(row => row.StartsWith("AMOUNT") && row.EndsWith(money(amount))), string.Join("|", rows));
        }

        /// <summary>The extended data echoes the ticket (the request's id) and names the transaction by its STAN.</summary>
        private static void extended(GetRefundResultCommand.ReceiptExtendedDataStruct data, GetTransactionResultCommand.TransactionResultStruct result)
        {
            Assert.AreEqual(result.transactionId, data.ticketNumberEcho);
            // The identifier is the transaction date without its first two characters, followed by
            // the STAN.
            Assert.AreEqual(result.transactionDate.Substring(2) + result.stan, data.transactionIdentifier);
        }

        // ------------------------------------------------------------------ jobs

        [TestMethod]
        public void paymentWithTheOnlineFlag()
        {
            GetPaymentResultCommand.PaymentResultStruct payment = pay(1234, "TX-PAY");
            performed(payment.transactionResultBase, OperationType.OPERATION_TYPE_PAYMENT, "TX-PAY", 1234);
            Assert.AreEqual(1234, payment.amount);
            Assert.AreEqual(0, payment.cashbackAmount);
            extended(payment.receiptExtendedDataStruct, payment.transactionResultBase);
            // The extended data must repeat the EMV application id from the payment result.
            Assert.AreEqual(payment.emvApplicationId, payment.receiptExtendedDataStruct.aid);
        }

        [TestMethod]
        public void paymentWithATechnologyFilter()
        {
            // stripe only: the stand-in reads the stripe, which asks for a signature
            GetPaymentResultCommand.PaymentResultStruct payment = pay(6543, "TX-FILTER", "8000");
            performed(payment.transactionResultBase, OperationType.OPERATION_TYPE_PAYMENT, "TX-FILTER", 6543);
            Assert.AreEqual((int)TechnologyTypeCode.TECHNOLOGY_TYPE_MAGNETIC_STRIPE, payment.technologyType);
            Assert.AreEqual(1, payment.transactionResultBase.receipt.signatureRequired);
        }

        [TestMethod]
        public void paymentWithCashback()
        {
            // A 2000 payment with 500 cashback must appear on the receipt as the amount 2000, and
            // as a TOTAL row of 2500 ("EUR 25,00").
            GetPaymentResultCommand.PaymentResultStruct payment = pay(2000, "TX-CASHBACK", "E800", 500);
            performed(payment.transactionResultBase, OperationType.OPERATION_TYPE_PAYMENT, "TX-CASHBACK", 2000);
            Assert.AreEqual(500, payment.cashbackAmount);
            Assert.AreEqual((int)CardTypeCode.CARD_TYPE_PAGOBANCOMAT, payment.cardType);
            Assert.IsTrue(receipt(payment.transactionResultBase).Any(row => row.StartsWith("TOTAL") && row.EndsWith(money(2500))));
        }

        [TestMethod]
        public void customizedPaymentWithItsNotifications()
        {
            OnCustomizedPaymentStartedCommand.OnCustomizedPaymentStartedCommandStruct started = new OnCustomizedPaymentStartedCommand.OnCustomizedPaymentStartedCommandStruct();
            started.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ONCUSTOMIZEDPAYMENTSTARTED);
            started.amount = 4321;
            // The started and stopped notifications have no completion event, so the test can only
            // observe them through the stub's log. terminalLogs waits until that line has been
            // written.
            terminalLogs("customized payment started, " + money(4321), () => Assert.AreEqual(1, client.callForInt(started)));

            CustomizedPaymentCommand.CustomizedPaymentCommandStruct request = new CustomizedPaymentCommand.CustomizedPaymentCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CUSTOMIZEDPAYMENT);
            request.amount = 4321;
            request.transactionId = "TX-CUSTOM";
            GetPaymentResultCommand.PaymentResultStruct payment = result<GetPaymentResultCommand.PaymentResultStruct>(request, MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED);
            performed(payment.transactionResultBase, OperationType.OPERATION_TYPE_PAYMENT, "TX-CUSTOM", 4321);

            OnCustomizedPaymentStoppedCommand.OnCustomizedPaymentStoppedCommandStruct stopped = new OnCustomizedPaymentStoppedCommand.OnCustomizedPaymentStoppedCommandStruct();
            stopped.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ONCUSTOMIZEDPAYMENTSTOPPED);
            stopped.result = 7;
            // The stop line must carry both the result code 7 that was sent and the amount of the
            // payment that ran before it.
            terminalLogs("customized payment stopped, result 7, " + money(4321), () => Assert.AreEqual(1, client.callForInt(stopped)));
        }

        [TestMethod]
        public void reversalOfTheLastPaymentWithAndWithoutFields47And48()
        {
            // The loop runs the first pass with empty fields 47 and 48, then a second pass with
            // values. Each pass pays first, so the reversal always has a last payment to reverse.
            foreach (string[] fields in new string[][] { new string[] { "", "" }, new string[] { "0102", "A1B2C3" } })
            {
                // The amount makes the two passes differ: 1100 for the empty fields, and 1100 + 4
                // = 1104 for "0102".
                int amount = 1100 + fields[0].Length;
                GetPaymentResultCommand.PaymentResultStruct payment = pay(amount, "TX-REVERSED");
                GetReversalResultCommand.ReversalResultStruct reversed = reverse(reversal("TX-REVERSED", "TX-REVERSAL", fields[0], fields[1]));
                performed(reversed.transactionResultBase, OperationType.OPERATION_TYPE_REVERSAL, "TX-REVERSAL", amount);
                Assert.AreEqual(amount, reversed.amount);
                Assert.AreEqual(payment.pan, reversed.pan);
                extended(reversed.receiptExtendedDataStruct, reversed.transactionResultBase);
            }
        }

        [TestMethod]
        public void retroactiveReversalOfAPaymentNamedByItsData()
        {
            GetPaymentResultCommand.PaymentResultStruct payment = pay(3333, "TX-RETRO-PAID");
            // A later payment is made so that the payment to reverse is no longer the last one;
            // only the data below can identify it.
            pay(1500, "TX-LATER");
            ReverseReactivePaymentCommand.ReverseReactivePaymentCommandStruct request = new ReverseReactivePaymentCommand.ReverseReactivePaymentCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_REVERSEREACTIVEPAYMENT);
            request.terminalId = "";
            request.paymentIdTrx = "TX-RETRO-PAID";
            request.transactionId = "TX-RETRO";
            request.addDataField47 = "";
            request.addDataField48 = "";
            request.cardPAN = "4000";
            request.AIIC = payment.acquirerId;
            request.amount = "3333";
            request.autCode = payment.approvalCode;
            request.STAN = payment.transactionResultBase.stan;
            // The date is sent without its first two characters and the time is cut to its first
            // four, taken from the original payment's result.
            request.date = payment.transactionResultBase.transactionDate.Substring(2);
            request.time = payment.transactionResultBase.transactionTime.Substring(0, 4);
            request.preAuthCode = "";
            GetReversalResultCommand.ReversalResultStruct reversed = reverse(request);
            performed(reversed.transactionResultBase, OperationType.OPERATION_TYPE_REVERSAL, "TX-RETRO", 3333);
            // the stand-in found the payment by its STAN and amount, not the later one
            Assert.AreEqual(payment.pan, reversed.pan);
        }

        [TestMethod]
        public void refund()
        {
            GetRefundResultCommand.RefundResultStruct refunded = result<GetRefundResultCommand.RefundResultStruct>(refund(6000, "TX-REFUND"), MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REFUNDCOMPLETED);
            performed(refunded.transactionResultBase, OperationType.OPERATION_TYPE_REFUND, "TX-REFUND", 6000);
            Assert.AreEqual(6000, refunded.amount);
            // the refund's technology bitmap F0 allows chip, which the stand-in takes above 50,00
            Assert.AreEqual((int)TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP, refunded.technologyType);
            extended(refunded.receiptExtendedDataStruct, refunded.transactionResultBase);
        }

        [TestMethod]
        public void preAuthorizationIntegrativeAndClosing()
        {
            // Opens with 5000 and fields "0102" and "A1B2"; closing with 6000 below covers this
            // amount plus the 1000 that is added.
            GetPreAuthResultCommand.PreAuthResultStruct opened = preAuthorize(1, 5000, "", "TX-PREAUTH", "0102", "A1B2");
            performed(opened.transactionResultBase, OperationType.OPERATION_TYPE_PRE_AUTHORIZATION, "TX-PREAUTH", 5000);
            Assert.AreEqual(1, opened.optype);
            // fields 47 and 48 come back as the result's additional data (the reply struct has no field for it)
            Assert.AreEqual("0102A1B2", ((PreAuthorizationResult)MPos.ConnectionLayer.MobilePosAdapter.getInstance().getTransactionResult()).getAddData());
            // The receipt must end a row with the pre-authorization code that the result returned.
            Assert.IsTrue(receipt(opened.transactionResultBase).Any(row => row.EndsWith(opened.preAuthorizationCode)));

            GetPreAuthResultCommand.PreAuthResultStruct added = preAuthorize(2, 1000, opened.preAuthorizationCode, "TX-PREAUTH-ADD");
            performed(added.transactionResultBase, OperationType.OPERATION_TYPE_PRE_AUTHORIZATION, "TX-PREAUTH-ADD", 1000);
            Assert.AreEqual(2, added.optype);
            Assert.AreEqual(opened.pan, added.pan);

            // up to the authorized 5000 + 1000
            GetPreAuthResultCommand.PreAuthResultStruct closed = preAuthorize(3, 6000, opened.preAuthorizationCode, "TX-PREAUTH-CLOSE");
            performed(closed.transactionResultBase, OperationType.OPERATION_TYPE_PRE_AUTHORIZATION, "TX-PREAUTH-CLOSE", 6000);
            Assert.AreEqual(3, closed.optype);
            Assert.AreEqual(opened.preAuthorizationCode, closed.preAuthorizationCode);
            extended(closed.receiptExtendedDataStruct, closed.transactionResultBase);
        }

        [TestMethod]
        public void totalsLocalDailyAndHost()
        {
            // Closing first empties the session, so the totals hold only the three payments below.
            // The second payment is offline (onlineFlag 0), and the third uses filter "E800" with
            // 400 cashback.
            closeSession();
            pay(1500, "TX-ONLINE");
            pay(2200, "TX-OFFLINE", "", 0, 0);
            pay(3000, "TX-DEBIT", "E800", 400);

            GetTotalResultCommand.TotalResultStruct local = totals(1);
            Assert.AreEqual((int)OperationType.OPERATION_TYPE_TOTALS, local.transactionResultBase.operationType);
            Assert.AreEqual(1, local.TotalResultType);
            Assert.AreEqual(2, local.NumberOfAcquirer);
            // 1500 + 2200 + 3000 + 400 = 7100. The first acquirer holds the two payments without
            // cashback, 3700 in total, and the offline 2200 of those is its one payment still to
            // notify. The second acquirer holds the 3000 payment, with 3400 including the
            // cashback.
            Assert.AreEqual(1500 + 2200 + 3000 + 400, local.GlobalTotal);
            Assert.AreEqual(1500 + 2200, local.Acquirer[0].PaymentTotals);
            Assert.AreEqual(2, local.Acquirer[0].PaymentNumber);
            Assert.AreEqual(0, local.Acquirer[0].TipCreditPaymentNumber);
            Assert.AreEqual(2200, local.Acquirer[0].ToNotifyPaymentsTotals);
            Assert.AreEqual(1, local.Acquirer[0].ToNotifyPaymentNumber);
            Assert.AreEqual(3000, local.Acquirer[1].PaymentTotals);
            Assert.AreEqual(1, local.Acquirer[1].CashBackCreditPaymentNumber);
            Assert.AreEqual(3000 + 400, local.Acquirer[1].AcquirerTotals);

            // the host never saw the offline payment
            GetTotalResultCommand.TotalResultStruct host = totals(3);
            Assert.AreEqual(3, host.TotalResultType);
            Assert.AreEqual(1500, host.Acquirer[0].PaymentTotals);
            // Without the offline 2200 this gives 1500 + 3000 + 400 = 4900.
            Assert.AreEqual(1500 + 3000 + 400, host.GlobalTotal);

            // the day holds this session and the closed ones before it
            GetTotalResultCommand.TotalResultStruct daily = totals(2);
            Assert.AreEqual(2, daily.TotalResultType);
            // Only lower bounds can be checked, because the day also counts the sessions that
            // earlier tests closed.
            Assert.IsTrue(daily.Acquirer[0].PaymentTotals >= 1500 + 2200 && daily.Acquirer[0].PaymentNumber >= 2);
        }

        [TestMethod]
        public void closeSessionReportsTotalsThatDiffer()
        {
            // The first close empties the session, so the only thing in it is the offline 2700
            // payment. The host never received that payment, so the local total is "2700", the
            // remote total is "0", and the close reports them as not congruent.
            closeSession();
            pay(2700, "TX-OFFLINE", "", 0, 0);
            GetCloseSessionResultCommand.CloseSessionResultStruct closed = closeSession();
            Assert.AreEqual((int)OperationType.OPERATION_TYPE_CLOSESESSION, closed.transactionResultBase.operationType);
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, closed.transactionResultBase.transactionResult);
            Assert.AreEqual((int)CloseSessionResultCode.CLOSE_SESSION_RESULT_SUCCESS_NOT_CONGRUENT_TOTALS, closed.result);
            Assert.AreEqual("2700", closed.localTotals);
            Assert.AreEqual("0", closed.remoteTotals);
            Assert.IsTrue(receipt(closed.transactionResultBase).Any(row => row.StartsWith("TERMINAL") && row.EndsWith(money(2700))));
        }

        [TestMethod]
        public void dllPutsTheTerminalIdInItsSlot()
        {
            SetUserIdCommand.SetUserIdStruct user = new SetUserIdCommand.SetUserIdStruct();
            user.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_SETUSERID);
            user.userId = "OP-DLL";
            // The operator id is set before the DLL, so that the receipt carries it as "OPERATOR
            // OP-DLL", and it is set back to empty only after the DLL result has been fetched.
            client.call<SetUserIdCommand.SetUserIdStruct>(user);
            GetDllResultCommand.DllResultStruct loaded = result<GetDllResultCommand.DllResultStruct>(dll("30005678", 1, "10.1.2.3", 7001), MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DLLCOMPLETED);
            user.userId = "";
            client.call<SetUserIdCommand.SetUserIdStruct>(user);

            Assert.AreEqual((int)OperationType.OPERATION_TYPE_DLL, loaded.transactionResultBase.operationType);
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, loaded.transactionResultBase.transactionResult);
            Assert.AreEqual("30005678", loaded.transactionResultBase.terminalId);
            Assert.AreEqual("TX-DLL", loaded.transactionResultBase.transactionId);
            string[] rows = receipt(loaded.transactionResultBase);
            string all = string.Join("|", rows) + " acquirers " + loaded.acquirerList;
            // gtIndex 1 is slot 1 (sent as 2), the host and the user id as sent
            Assert.IsTrue(rows.Any(row => row.Contains("GT SLOT 1") && row.Contains("GT ID 000042")), all);
            Assert.IsTrue(rows.Any(row => row.StartsWith("HOST 10.1.2.3:7001")), all);
            Assert.IsTrue(rows.Any(row => row.StartsWith("OPERATOR OP-DLL")), all);
            // name;id;TID per acquirer, the names as the receipt lists them
            string[] fields = loaded.acquirerList.Split(';');
            Assert.AreEqual(7, fields.Length, all);
            for (int a = 0; a < 2; a++)
            {
                Assert.IsTrue(rows.Any(row => row.Trim() == fields[3 * a]), all);
                Assert.AreEqual(12, fields[3 * a + 1].Length, all);
                Assert.AreEqual("30005678", fields[3 * a + 2], all);
            }
        }

        [TestMethod]
        public void lastTransactionResultRepeatsThePayment()
        {
            GetPaymentResultCommand.PaymentResultStruct payment = pay(1212, "TX-LAST");
            // GETLASTTRANSACTIONRESULT returns only the common result struct. The matching STAN
            // shows it is the same payment, not a new one.
            GetTransactionResultCommand.TransactionResultStruct last = client.call<GetTransactionResultCommand.TransactionResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETLASTTRANSACTIONRESULT);
            performed(last, OperationType.OPERATION_TYPE_PAYMENT, "TX-LAST", 1212);
            Assert.AreEqual(payment.transactionResultBase.stan, last.stan);
        }

        // ------------------------------------------------------------------ error paths

        [TestMethod]
        public void operationsWhileAPaymentWaitsForTheCardAreBusyUntilItIsCancelled()
        {
            // ..96: the stand-in holds the payment until a cancel
            Assert.AreEqual(1, client.callForInt(GatewayTest.payment(1896, "TX-HELD")));
            Thread.Sleep(500); // until the held payment has taken the terminal

            // Each busy request still produces its own completion event and result, carrying its
            // own id and amount, but with RESULT_POS_BUSY.
            GetPaymentResultCommand.PaymentResultStruct busy = pay(1000, "TX-BUSY");
            Assert.AreEqual((int)TransactionResultCode.RESULT_POS_BUSY, busy.transactionResultBase.transactionResult);
            Assert.AreEqual("TX-BUSY", busy.transactionResultBase.transactionId);
            GetRefundResultCommand.RefundResultStruct refundBusy = result<GetRefundResultCommand.RefundResultStruct>(refund(1000, "TX-BUSY-REFUND"), MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REFUNDCOMPLETED);
            Assert.AreEqual((int)TransactionResultCode.RESULT_POS_BUSY, refundBusy.transactionResultBase.transactionResult);
            Assert.AreEqual(1000, refundBusy.amount);
            GetDllResultCommand.DllResultStruct dllBusy = result<GetDllResultCommand.DllResultStruct>(dll(TestHost.TID, 0, "10.1.2.3", 7001), MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DLLCOMPLETED);
            Assert.AreEqual((int)TransactionResultCode.RESULT_POS_BUSY, dllBusy.transactionResultBase.transactionResult);

            CancelTransactionCommand.CancelTransactionResponse cancelled = client.call<CancelTransactionCommand.CancelTransactionResponse>(GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CANCELTRANSACTION));
            Assert.AreEqual(1, cancelled.result);
            // The held payment completes only after the cancel, with RESULT_ABORTED_BY_USER, its
            // own id, and its amount 1896.
            client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_PAYMENTCOMPLETED);
            GetPaymentResultCommand.PaymentResultStruct held = client.call<GetPaymentResultCommand.PaymentResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT);
            Assert.AreEqual((int)TransactionResultCode.RESULT_ABORTED_BY_USER, held.transactionResultBase.transactionResult);
            Assert.AreEqual("TX-HELD", held.transactionResultBase.transactionId);
            Assert.AreEqual(1896, held.amount);
        }

        [TestMethod]
        public void aPaymentTheLayerCannotBuildLeavesTheGatewayServing()
        {
            // a terminal id that is no hex: the request cannot be built
            PaymentCommand.PaymentCommandStruct request = GatewayTest.payment(1000, "TX-BAD-TID");
            request.terminalId = "XYZ";
            // The gateway still accepts the request (1); the failure happens only when the layer
            // tries to build it.
            Assert.AreEqual(1, client.callForInt(request));
            // After a one-second wait, the adapter must still report that it is started up. The
            // test then connects device 1 again and expects a normal payment to be performed.
            Thread.Sleep(1000);
            Assert.AreEqual(1, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_ISSTARTEDUP));
            GatewayTest.connect(client, 1);
            performed(pay(1000, "TX-AFTER").transactionResultBase, OperationType.OPERATION_TYPE_PAYMENT, "TX-AFTER", 1000);
        }

        [TestMethod]
        public void deniedPaymentAndReversalOrClosingWithNothingBeforeThem()
        {
            // Closing the session first leaves nothing to reverse, and a denied payment does not
            // count as one. The reversal and the pre-authorization closing with code "PA000000"
            // therefore come back as RESULT_TRANSACTION_DENIED.
            closeSession();
            GetPaymentResultCommand.PaymentResultStruct denied = pay(1299, "TX-DENIED");
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_DENIED, denied.transactionResultBase.transactionResult);
            Assert.AreEqual(1299, denied.amount);
            // Even a denied payment produces a full receipt, which must show the amount 1299 ("EUR
            // 12,99").
            Assert.IsTrue(receipt(denied.transactionResultBase).Any(row => row.EndsWith(money(1299))));

            // the session is closed and the denied payment is no payment: nothing to reverse
            GetReversalResultCommand.ReversalResultStruct reversed = reverse(reversal("TX-DENIED", "TX-NO-REVERSAL", "", ""));
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_DENIED, reversed.transactionResultBase.transactionResult);
            Assert.AreEqual("TX-NO-REVERSAL", reversed.transactionResultBase.transactionId);

            GetPreAuthResultCommand.PreAuthResultStruct closing = preAuthorize(3, 1000, "PA000000", "TX-NO-PREAUTH");
            Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_DENIED, closing.transactionResultBase.transactionResult);
            Assert.AreEqual(3, closing.optype);
        }
    }
}
