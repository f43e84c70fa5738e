/*
 * Starts one TerminalStub process and one MobilePosAdapterGateway for the whole test run and stops
 * the stub when the run ends. startTerminal and stopTerminal are shared with the tests that
 * replace the terminal, and the current process is kept in a static field, which terminalLogs in
 * the transaction tests listens on. Before any test runs, the setup saves the answers to the
 * result commands and the current device, then starts the adapter up and waits for it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace PaymentTerminalTest
{
    /// <summary>
    /// One gateway for the whole test run, joined as Program.Main joins it: the terminal link is an
    /// EthernetStreamServer to the terminal stand-in, and the gateway serves 127.0.0.1:10000.
    /// </summary>
    [TestClass]
    public class TestHost
    {
        /// <summary>
        /// The same port is passed to the stub on its command line and to the gateway's link, so
        /// the two meet on it.
        /// </summary>
        public const int TERMINAL_PORT = 20517;
        public const string SERIAL = "40000017";
        public const string TID = "30001234";
        public const string SOFTWARE_VERSION = "2.4.1";

        /// <summary>The terminal stand-in (stubs/TerminalStub); its standard input takes its commands.</summary>
        public static Process terminal;

        /// <summary>Replies to result commands asked before any operation ran.</summary>
        public static GetTransactionResultCommand.TransactionResultStruct firstTransactionResult;
        public static GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse firstCardInteractionResult;
        public static int firstCurrentPos;

        /// <summary>
        /// Runs "dotnet TerminalStub.dll &lt;port&gt; &lt;serial&gt; &lt;tid&gt; &lt;version&gt;
        /// [options…]" and blocks until the process writes its first output line, failing the test
        /// after 30 s. Each call replaces the terminal field, so the previous process must already
        /// be stopped.
        /// </summary>
        public static void startTerminal(string serial, string tid, string softwareVersion, params string[] options)
        {
            ProcessStartInfo start = new ProcessStartInfo("dotnet");
            start.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "TerminalStub.dll"));
            start.ArgumentList.Add(TERMINAL_PORT.ToString());
            start.ArgumentList.Add(serial);
            start.ArgumentList.Add(tid);
            start.ArgumentList.Add(softwareVersion);
            foreach (string option in options) start.ArgumentList.Add(option);
            start.RedirectStandardInput = true;
            start.RedirectStandardOutput = true;
            terminal = Process.Start(start);
            // its first line says it listens; the rest is read only to keep its pipe flowing
            ManualResetEventSlim listening = new ManualResetEventSlim();
            // The handler is attached before BeginOutputReadLine, which is what starts
            // asynchronous reading, so the first line cannot be missed. Every later line sets the
            // event again, which does nothing.
            terminal.OutputDataReceived += (sender, line) => listening.Set();
            terminal.BeginOutputReadLine();
            Assert.IsTrue(listening.Wait(30000), "terminal stand-in did not start");
        }

        public static void stopTerminal()
        {
            // Waiting for the exit makes sure the old process has ended before a startTerminal
            // that follows can begin.
            terminal.Kill();
            terminal.WaitForExit();
        }

        [AssemblyInitialize]
        public static void start(TestContext context)
        {
            // The stub is started and is listening before the gateway and its link are created.
            startTerminal(SERIAL, TID, SOFTWARE_VERSION);
            EthernetStreamServer link = new EthernetStreamServer();
            link.setIpAddress("127.0.0.1");
            link.setTcpPort(TERMINAL_PORT);
            MobilePosAdapterGateway gateway = new MobilePosAdapterGateway();
            gateway.setPosStreamServer(link);
            gateway.start();

            using (GatewayClient client = new GatewayClient())
            {
                // These two results are read before STARTUP and before any connection, and are
                // kept for tests that check the replies when no operation has run.
                firstTransactionResult = client.call<GetTransactionResultCommand.TransactionResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT);
                firstCardInteractionResult = client.call<GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT);
                client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_STARTUP);
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STARTED);
                // Read after STARTED but before any test connects a device.
                firstCurrentPos = client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS);
            }
        }

        [AssemblyCleanup]
        public static void stop()
        {
            stopTerminal();
        }
    }
}
