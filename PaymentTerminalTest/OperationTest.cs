/*
 * Drives the gateway's non-payment operations end to end against the simulated terminal attached
 * as device 1, and checks what comes back. Most tests follow one order. They run
 * GatewayTest.connect, then send a request built by a small factory around GatewayClient.header,
 * and callForInt returns 1 when the request is accepted. They then call waitEvent for the matching
 * completion event, and only after that send a separate result command that reads what the
 * terminal reported. Where the client sees nothing useful, terminalLine watches the terminal
 * process's standard output instead. Tests share that process, the NLog configuration and the
 * StaticStatus flag, so what they change is put back in finally blocks.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer;
using MPos.ConnectionLayer.Plugin;
using MPosServer.Gateway;
using CardCommand = MobilePosAdapter.CardInteractionCommand;
using CardInteractionResultCode = MobilePosAdapter.CardInteractionResultCode;
using DataAcquisitionFormatCode = MobilePosAdapter.DataAcquisitionFormatCode;
using DataAcquisitionResultCode = MobilePosAdapter.DataAcquisitionResultCode;

namespace PaymentTerminalTest
{
    /// <summary>
    /// The terminal's other operations through the gateway with the terminal stand-in (device 1):
    /// data acquisition, card interaction, Wi-Fi, send file, software update, reboot, menu, user id,
    /// service receipt and status message.
    /// </summary>
    [TestClass]
    public class OperationTest
    {
        /// <summary>
        /// Builds a data acquisition request where customerCancel and showOnDisplay are always 1,
        /// so only the action and timeout vary; a timeout of 0 is what forces RESULT_TIMEOUT in
        /// dataAcquisitionWithNoTimeReportsTheTimeout.
        /// </summary>
        private static DataAcquisitionCommand.DataAcquisitionCommandStruct dataAcquisition(int actionValue, int timeout)
        {
            DataAcquisitionCommand.DataAcquisitionCommandStruct request = new DataAcquisitionCommand.DataAcquisitionCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION);
            request.actionValue = actionValue;
            request.timeout = timeout;
            request.customerCancel = 1;
            request.showOnDisplay = 1;
            return request;
        }

        /// <summary>
        /// Builds a card interaction request; command is a code such as ATBP or a CardCommand
        /// constant, and apdu is hex text that is left empty when nothing goes to the chip.
        /// </summary>
        private static CardInteractionCommand.CardInteractionCommandStruct cardInteraction(string command, string apdu, int huntingTime, int iccOption)
        {
            CardInteractionCommand.CardInteractionCommandStruct request = new CardInteractionCommand.CardInteractionCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION);
            request.cardInteractionCommand = command;
            request.apduCommands = apdu;
            request.huntingTime = huntingTime;
            request.iccOption = iccOption;
            return request;
        }

        /// <summary>opOption 1 scan, 2 connect (wifiConnOpt 0x8000 DHCP, 0x4000 static address), 4 disconnect, 8 status.</summary>
        private static PosWifiOpCommand.PosWifiOpCommandStruct wifi(int opOption, string ssid = "", string password = "", int connOpt = 0, string staticIp = "")
        {
            PosWifiOpCommand.PosWifiOpCommandStruct request = new PosWifiOpCommand.PosWifiOpCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSWIFIOPREQ);
            request.opOption = opOption;
            request.posWifiAPconnStruct.wifiSSID = ssid;
            request.posWifiAPconnStruct.wifiPwd = password;
            request.posWifiAPconnStruct.wifiConnOpt = connOpt;
            request.posWifiAPconnStruct.wifiStaticIp = staticIp;
            // Gateway and subnet mask are filled only when a static address is given; for the DHCP
            // connect and for scan, status and disconnect, staticIp is empty and both stay empty.
            request.posWifiAPconnStruct.wifiGtw = staticIp == "" ? "" : "192.168.7.1";
            request.posWifiAPconnStruct.wifiGtwBkp = "";
            request.posWifiAPconnStruct.wifiSubnetMask = staticIp == "" ? "" : "255.255.255.0";
            request.posWifiAPconnStruct.wifiPrimaryDNS = "";
            return request;
        }

        /// <summary>
        /// fileName carries the full local path, which the gateway reads itself before anything
        /// reaches the terminal, as sendFileOfAMissingFileIsRefused relies on.
        /// </summary>
        private static SendFileRequestToPosCommand.SendFileRequestToPosStruct sendFile(string path, FileType type, string owner)
        {
            SendFileRequestToPosCommand.SendFileRequestToPosStruct request = new SendFileRequestToPosCommand.SendFileRequestToPosStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_SENDFILEREQUESTTOPOS);
            request.fileName = path;
            request.fileType = type;
            request.fileOwner = owner;
            return request;
        }

        /// <summary>
        /// The kit is named by local path; GETSOFTWAREUPDATEINFO afterwards reports that file's
        /// length as filesize.
        /// </summary>
        private static PosSoftwareUpdateCommand.PosSoftwareUpdateCommandStruct localUpdate(string kit)
        {
            PosSoftwareUpdateCommand.PosSoftwareUpdateCommandStruct request = new PosSoftwareUpdateCommand.PosSoftwareUpdateCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSSOFTWAREUPDATE);
            request.updateKitFilename = kit;
            return request;
        }

        /// <summary>A temporary file of the given size, with bytes that differ from file to file.</summary>
        private static string tempFile(int size)
        {
            byte[] data = new byte[size];
            new Random().NextBytes(data);
            // GetTempFileName already creates an empty file, so with size 0 the file exists but
            // stays empty; callers delete it in their finally blocks.
            string path = Path.GetTempFileName();
            File.WriteAllBytes(path, data);
            return path;
        }

        /// <summary>Runs the action and returns the first line the stand-in prints after it that contains the text.</summary>
        private static string terminalLine(string text, Action action)
        {
            string found = null;
            ManualResetEventSlim seen = new ManualResetEventSlim();
            DataReceivedEventHandler handler = (sender, line) =>
            {
                // The found == null check keeps only the first matching line, so later matches
                // never overwrite it; null Data, which arrives when the output stream closes, is
                // skipped.
                if (found == null && line.Data != null && line.Data.Contains(text))
                {
                    found = line.Data;
                    seen.Set();
                }
            };
            // Subscribing before the action runs means a line printed while the action is still in
            // progress is not missed.
            TestHost.terminal.OutputDataReceived += handler;
            try
            {
                action();
                // Waits up to 30000 ms; if no line matches, the assertion throws and nothing is
                // returned.
                Assert.IsTrue(seen.Wait(30000), "the terminal printed nothing with " + text);
            }
            finally
            {
                // Removed in finally, so the handler stops receiving the shared terminal's output
                // in later tests even when the action or the wait failed.
                TestHost.terminal.OutputDataReceived -= handler;
            }
            return found;
        }

        /// <summary>
        /// All three update kinds go through this one path: the request must be accepted with 1,
        /// POSSOFTWAREUPDATECOMPLETED must arrive, and only then is the result code read and
        /// returned.
        /// </summary>
        private static int softwareUpdateResult(GatewayClient client, object request)
        {
            Assert.AreEqual(1, client.callForInt(request));
            client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSSOFTWAREUPDATECOMPLETED);
            return client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREUPDATERESULT);
        }

        /// <summary>
        /// Sends a five-byte reboot mask where only the first byte varies and waits for
        /// REBOOTCOMPLETED. It then reads the outcome through GETTRANSACTIONRESULT as a
        /// RebootResultStruct and returns its shared transactionResultBase part.
        /// </summary>
        private static GetTransactionResultCommand.TransactionResultStruct reboot(GatewayClient client, byte firstMaskByte)
        {
            RebootCommand.RebootCommandStruct request = new RebootCommand.RebootCommandStruct();
            request.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_REBOOT);
            request.rebootMask = new byte[] { firstMaskByte, 0, 0, 0, 0 };
            Assert.AreEqual(1, client.callForInt(request));
            client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_REBOOTCOMPLETED);
            return client.call<GetRebootResultCommand.RebootResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT).transactionResultBase;
        }

        [TestMethod]
        public void dataAcquisitionReturnsTheTerminalsData()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // Action 10 with timeout 30; the 1 only means the gateway accepted the request,
                // and the data come through the result command later.
                Assert.AreEqual(1, client.callForInt(dataAcquisition(10, 30)));
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DATAACQUISTIONCOMPLETED);

                GetDataAcquisitionResultCommand.GetDataAcquisitionResultCommandResponse result =
                    client.call<GetDataAcquisitionResultCommand.GetDataAcquisitionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT);
                Assert.AreEqual((int)DataAcquisitionResultCode.RESULT_DATA_ACQUISITION_SUCCESS, result.result);
                Assert.AreEqual(10, result.actionValue);
                // the stand-in answers action n in format (n - 1) % 4, a picture starting with its signature and the action
                Assert.AreEqual((int)DataAcquisitionFormatCode.PICTURE_BMP, result.dataFormat);
                // The data are hex text: 424D is the bitmap signature, and 0A is 10, the action
                // that was sent.
                StringAssert.StartsWith(result.data, "424D0A");
            }
        }

        [TestMethod]
        public void dataAcquisitionWithNoTimeReportsTheTimeout()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // A zero timeout is still accepted and still raises the completion event; the
                // failure shows only in the result code.
                Assert.AreEqual(1, client.callForInt(dataAcquisition(10, 0)));
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DATAACQUISTIONCOMPLETED);

                GetDataAcquisitionResultCommand.GetDataAcquisitionResultCommandResponse result =
                    client.call<GetDataAcquisitionResultCommand.GetDataAcquisitionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT);
                Assert.AreEqual((int)DataAcquisitionResultCode.RESULT_TIMEOUT, result.result);
                // Either null or empty passes, since no data should come back.
                Assert.IsTrue(string.IsNullOrEmpty(result.data));
            }
        }

        [TestMethod]
        public void cardInteractionSendsTheApduToTheChip()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // The application identifier: 7 bytes written as 14 hex digits.
                string aid = "A0000000041010";
                // A SELECT by name: CLA 00, INS A4, P1 04, P2 00, Lc 07, then the 7-byte AID;
                // huntingTime is 0 and iccOption is 1.
                Assert.AreEqual(1, client.callForInt(cardInteraction("ATBP", "00A4040007" + aid, 0, 1)));
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CARDINTERACTIONCOMPLETED);

                GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse result =
                    client.call<GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT);
                Assert.AreEqual("ATBP", result.cardInteractionCommand);
                Assert.AreEqual((int)CardInteractionResultCode.RESULT_CARD_EXCECUTION_SUCCESS, result.resultCode);
                Assert.IsTrue(result.cardPresent);
                Assert.AreEqual("1", result.iccCardType);
                Assert.AreEqual("0", result.clessCardType);
                // atr is hex text with two digits per byte, so for example a 20-digit ATR must
                // report atrLength 10.
                Assert.AreEqual(result.atr.Length / 2, result.atrLength);
                // the stand-in answers a SELECT with an FCI naming the selected application
                string fci = "6F0984" + "07" + aid + "9000";
                Assert.AreEqual(fci, result.response);
                // The ASCII result command must give back the same hex text as the binary result.
                Assert.AreEqual(fci, client.call<GetCardInteractionResultAsciiCommand.GetCardInteractionResultAsciiCommandResponse>(
                    CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT_ASCII).responseAscii);

                // a stripe read while card logging is suppressed: the tracks reach the client, and
                // no log line, debug ones included, holds them
                NLog.Targets.MemoryTarget log = new NLog.Targets.MemoryTarget("cardLog") { Layout = "${message}" };
                // A memory target on all levels catches debug lines too, and
                // ReconfigExistingLoggers makes loggers that already exist pick up the new rule.
                NLog.LogManager.Configuration.AddRuleForAllLevels(log);
                NLog.LogManager.ReconfigExistingLoggers();
                // The flag is static and process-wide, so it is cleared in finally; otherwise
                // later tests would run with card logging suppressed.
                MobilePosAdapter.StaticStatus.noLogCardIntercation = true;
                try
                {
                    CardInteractionCommand.CardInteractionCommandStruct stripe = cardInteraction(CardCommand.CARD_DETECT, "", 0, 0);
                    // magOptions 1 on a card detect is the stripe read; its track data are what
                    // must stay out of the log.
                    stripe.magOptions = 1;
                    Assert.AreEqual(1, client.callForInt(stripe));
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CARDINTERACTIONCOMPLETED);
                    result = client.call<GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT);
                    Assert.AreEqual(result.track2Lenght, result.track2Data.Length);
                    // The PAN is the part of track 2 before the '=' separator.
                    string pan = result.track2Data.Split('=')[0];
                    // A non-empty log proves logging ran, so the absence check below cannot pass
                    // merely because nothing was captured.
                    Assert.IsTrue(log.Logs.Count > 0);
                    // On failure, the message lists every log line that contained the PAN.
                    Assert.IsFalse(log.Logs.Any(line => line.Contains(pan)), string.Join("\n", log.Logs.Where(line => line.Contains(pan))));
                }
                finally
                {
                    MobilePosAdapter.StaticStatus.noLogCardIntercation = false;
                    // Removing the target by name and reconfiguring again keeps it from collecting
                    // lines in later tests.
                    NLog.LogManager.Configuration.RemoveTarget("cardLog");
                    NLog.LogManager.ReconfigExistingLoggers();
                }
            }
        }

        [TestMethod]
        public void cardInteractionWaitingForACardIsCancelled()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // no reader option: the stand-in waits the hunting time for a card
                terminalLine("card interaction ATBO waits", () => Assert.AreEqual(1, client.callForInt(cardInteraction("ATBO", "", 60, 0))));
                // meanwhile the terminal is busy: a data acquisition is refused without reaching it
                Assert.AreEqual(1, client.callForInt(dataAcquisition(10, 30)));
                // The refusal still comes through the usual completion event and result command,
                // with RESULT_HARDWARE_ERROR as its code.
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_DATAACQUISTIONCOMPLETED);
                Assert.AreEqual((int)DataAcquisitionResultCode.RESULT_HARDWARE_ERROR,
                    client.call<GetDataAcquisitionResultCommand.GetDataAcquisitionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DATA_ACQUISITION_RESULT).result);

                // CANCEL_COMMAND is itself a card interaction, but the result read after its
                // completion event describes the ATBO command it ended.
                Assert.AreEqual(1, client.callForInt(cardInteraction(CardCommand.CANCEL_COMMAND, "", 0, 0)));
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CARDINTERACTIONCOMPLETED, 20);

                GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse result =
                    client.call<GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT);
                Assert.AreEqual("ATBO", result.cardInteractionCommand);
                Assert.AreEqual((int)CardInteractionResultCode.RESULT_CARD_NOT_PRESENT, result.resultCode);
                Assert.IsFalse(result.cardPresent);
                // cancelledCommand "1" marks the result as coming from the cancel rather than from
                // a card or a timeout.
                Assert.AreEqual("1", result.cancelledCommand);
            }
        }

        [TestMethod]
        public void wifiOperationsReportTheAccessPoint()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // Every Wi-Fi operation needs the same accept, wait and result steps, so the
                // lambda keeps them together and returns the result to check.
                Func<PosWifiOpCommand.PosWifiOpCommandStruct, GetPosWifiOpReqResultCommand.GetPosWifiOpReqResultCommandResponse> run = request =>
                {
                    Assert.AreEqual(1, client.callForInt(request));
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSWIFIOPREQCOMPLETED);
                    return client.call<GetPosWifiOpReqResultCommand.GetPosWifiOpReqResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSWIFIOPREQRESULT);
                };

                // the stand-in's networks: STANDIN-AP at -42 dBm, LAB-NET at -78
                GetPosWifiOpReqResultCommand.GetPosWifiOpReqResultCommandResponse result = run(wifi(2, "STANDIN-AP", "standin-pass", 0x8000));
                Assert.AreEqual("STANDIN-AP", result.essid);
                Assert.AreEqual("-42", result.rssi);
                // A status request (8) right after the connect must name the same access point.
                Assert.AreEqual("STANDIN-AP", run(wifi(8)).essid);

                result = run(wifi(2, "LAB-NET", "lab-network", 0x4000, "192.168.7.20"));
                Assert.AreEqual("LAB-NET", result.essid);
                Assert.AreEqual("-78", result.rssi);
                // After the second connect, a scan (1) also reports LAB-NET as essid.
                Assert.AreEqual("LAB-NET", run(wifi(1)).essid);

                // After a disconnect (4), essid is null or empty.
                Assert.IsTrue(string.IsNullOrEmpty(run(wifi(4)).essid));
            }
        }

        [TestMethod]
        public void sendFileReachesTheTerminalWhole()
        {
            // 2500 random bytes; the same bytes are read back from disk below to compute the
            // expected CRC.
            string path = tempFile(2500);
            try
            {
                using (GatewayClient client = new GatewayClient())
                {
                    GatewayTest.connect(client, 1);
                    // The action covers both the request and the completion event. The handler is
                    // listening throughout, so the terminal's line is caught whether it prints
                    // before or after the event.
                    string line = terminalLine("-> 8033", () =>
                    {
                        Assert.AreEqual(1, client.callForInt(sendFile(path, FileType.APK, "com.standin.app")));
                        client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_SENDFILETOPOSCOMPLETED);
                    });
                    // the stand-in puts the packets together by offset and prints what it got
                    StringAssert.Contains(line, "file " + Path.GetFileName(path) + " type 1 owner com.standin.app 2500 bytes crc "
                        + Convert.ToHexString(Crc32.calculate(File.ReadAllBytes(path))));
                }
            }
            finally
            {
                File.Delete(path);
            }
        }

        [TestMethod]
        public void sendFileOfAMissingFileIsRefused()
        {
            using (GatewayClient client = new GatewayClient())
            {
                // A normal connect to device 1 runs first, and the raw request below is sent only
                // after it.
                GatewayTest.connect(client, 1);
            }
            // A fresh GUID name in the temp folder, so no such file exists.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            using (TcpClient tcp = new TcpClient("127.0.0.1", 10000))
            {
                // The request goes out raw through TcpClient on port 10000 instead of through
                // GatewayClient, so the test can observe that no reply comes back at all.
                byte[] request = GatewayClient.toBytes(sendFile(path, FileType.MEDIA_FILE, ""));
                tcp.GetStream().Write(request, 0, request.Length);
                // The 5000 ms timeout bounds the read below: a Read that returns 0 means the
                // gateway closed the connection, while silence past the timeout throws instead.
                tcp.ReceiveTimeout = 5000;
                // no reply: the gateway reads the file before anything goes to the terminal and drops the request
                Assert.AreEqual(0, tcp.GetStream().Read(new byte[8], 0, 8));
            }
            using (GatewayClient client = new GatewayClient())
            {
                // About two seconds of polling: the Sleep in the increment runs after each of the
                // 20 GETEVENT calls, and none of them may return the send file completion event.
                for (int i = 0; i < 20; i++, Thread.Sleep(100))
                {
                    Assert.AreNotEqual((int)MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_SENDFILETOPOSCOMPLETED, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT));
                }
                // The terminal must still be operative afterwards.
                Assert.AreEqual((int)PosStatusCode.POS_STATUS_OPERATIVE, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS));
            }
        }

        [TestMethod]
        public void softwareUpdatesFromLocalKitPdmAndTms()
        {
            // two whole 9216-byte blocks: the last one must still start the install
            string kit = tempFile(2 * 9216);
            try
            {
                using (GatewayClient client = new GatewayClient())
                {
                    GatewayTest.connect(client, 1);
                    // The local kit is 18432 bytes and must be reported as performed.
                    Assert.AreEqual((int)PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_PERFORMED, softwareUpdateResult(client, localUpdate(kit)));
                    GetSWUpadateInfo.GetSWUpdateInfoResponse info = client.call<GetSWUpadateInfo.GetSWUpdateInfoResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREUPDATEINFO);
                    // filesize and sendsize are both 18432, showing that every byte was sent, the
                    // last block included; running 0 shows that no update is still in progress.
                    Assert.AreEqual(2 * 9216, info.filesize);
                    Assert.AreEqual(2 * 9216, info.sendsize);
                    Assert.AreEqual(0, info.running);

                    PosSoftwareUpdateCommandPDM.PosSoftwareUpdateCommandStructPDM pdm = new PosSoftwareUpdateCommandPDM.PosSoftwareUpdateCommandStructPDM();
                    pdm.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSSOFTWAREUPDATEPDM);
                    pdm.updateKitFilename = kit;
                    pdm.msgToShow = "PDM UPDATE";
                    // asynchronous (0x80000000): the option word goes out as a negative int
                    pdm.updateOpt = 0xC0000000;
                    // The PDM update reuses the same kit file and the same accept, event and
                    // result order.
                    Assert.AreEqual((int)PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_PERFORMED, softwareUpdateResult(client, pdm));

                    PosSoftwareUpdateCommandWiFi.PosSoftwareUpdateCommandStructWiFi tms = new PosSoftwareUpdateCommandWiFi.PosSoftwareUpdateCommandStructWiFi();
                    tms.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_POSSOFTWAREUPDATEREQ);
                    tms.msgToShow = "TMS UPDATE";
                    // The TMS update names no kit file; it gives the terminal a host address, port
                    // and connection option instead.
                    tms.updateOpt = 0x20000000;
                    tms.tmsHostStruct.tmsIpAddress = "10.20.30.40";
                    tms.tmsHostStruct.tmsIpPort = 8443;
                    tms.tmsHostStruct.tmsConnOpt = 0x8000;
                    Assert.AreEqual((int)PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_PERFORMED, softwareUpdateResult(client, tms));
                }
            }
            finally
            {
                File.Delete(kit);
            }
        }

        [TestMethod]
        public void softwareUpdateWithAMissingKitFails()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // A GUID name with .zip in the temp folder makes the kit missing. The request is
                // still accepted with 1, as softwareUpdateResult asserts, and only the result is
                // FAILED.
                string missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".zip");
                Assert.AreEqual((int)PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED, softwareUpdateResult(client, localUpdate(missing)));

                // an empty kit: the terminal refuses it, and the kit is no longer held open
                string empty = tempFile(0);
                try
                {
                    Assert.AreEqual((int)PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED, softwareUpdateResult(client, localUpdate(empty)));
                    // Opening with FileShare.None throws if any handle on the file is still open,
                    // so this line fails if the gateway still holds the empty kit.
                    File.Open(empty, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose();
                }
                finally
                {
                    File.Delete(empty);
                }
            }
        }

        [TestMethod]
        public void rebootReportsTheTerminalsResult()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // Mask byte 0x01 must yield a result typed OPERATION_TYPE_REBOOT and reported as
                // performed.
                GetTransactionResultCommand.TransactionResultStruct result = reboot(client, 0x01);
                Assert.AreEqual((int)OperationType.OPERATION_TYPE_REBOOT, result.operationType);
                Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_PERFORMED, result.transactionResult);
                // the stand-in refuses an empty mask
                Assert.AreEqual((int)TransactionResultCode.RESULT_TRANSACTION_DENIED, reboot(client, 0x00).transactionResult);
            }
        }

        [TestMethod]
        public void showPosMenuReachesTheTerminal()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // SHOWPOSMENU is sent as a bare command type with no struct; the test passes once
                // the terminal prints a line containing "menu result".
                terminalLine("menu result", () => Assert.AreEqual(1, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_SHOWPOSMENU)));
            }
        }

        [TestMethod]
        public void userIdIsPrintedOnTheServiceReceipt()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // TickCount modulo 100000 turns a count of 123456789 into OP56789, so a receipt
                // left over from another run is unlikely to match.
                string userId = "OP" + Environment.TickCount % 100000;
                SetUserIdCommand.SetUserIdStruct setUserId = new SetUserIdCommand.SetUserIdStruct();
                setUserId.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_SETUSERID);
                setUserId.userId = userId;
                // The user id is set before the payment so that the receipt copy produced for it
                // carries the operator row.
                client.call<SetUserIdCommand.SetUserIdStruct>(setUserId);

                // amount ..77: the stand-in sends an unsolicited copy of the receipt after the payment
                Assert.AreEqual(1, client.callForInt(GatewayTest.payment(1077, "OP-77")));
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_RECEIPTRECEPTION);

                GetServiceOperationReceiptCommand.GetServiceOperationReceiptResponse receipt =
                    client.call<GetServiceOperationReceiptCommand.GetServiceOperationReceiptResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSERVICEOPERATIONRECEIPT);
                Assert.AreEqual(1, receipt.result);
                // Rows are trimmed and null text becomes empty, so padding and empty rows don't
                // break the exact matches below.
                string[] rows = Array.ConvertAll(receipt.receipt.rows, row => (row.text ?? "").Trim());
                CollectionAssert.Contains(rows, "*** COPY ***");
                CollectionAssert.Contains(rows, "OPERATOR " + userId);
                // The amount row only has to start with AMOUNT and end with the value, so the
                // spacing between them doesn't matter.
                Assert.IsTrue(Array.Exists(rows, row => row.StartsWith("AMOUNT") && row.EndsWith("EUR 10,77")));
            }
        }

        [TestMethod]
        public void statusMessageFromTheTerminal()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // A line written to the terminal's standard input makes it send an unsolicited
                // status message, here with code 42 and text PAPER LOW.
                TestHost.terminal.StandardInput.WriteLine("status 42 PAPER LOW");
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSMESSAGERECEIVED);

                GetStatusMessageResult.StatusMessageResultStruct status =
                    client.call<GetStatusMessageResult.StatusMessageResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_STATUSMESSAGERESULT);
                // The code and the text come back as separate fields, exactly as they were sent.
                Assert.AreEqual(42, status.code);
                Assert.AreEqual("PAPER LOW", status.description);
            }
        }
    }
}
