/*
 * Exercises the gateway's connection handling for device 1 against a separate TerminalStub
 * process, using a GatewayClient that sends commands and reads queued events. assertInformation is
 * the shared check: it reads each information command in turn and compares the answers with the
 * serial, TID and version the stub was started with. The two tests depend on the assembly-wide
 * setup in TestHost, which starts the stub and the gateway before any test runs. The drop test
 * replaces the stub process mid-test and always puts the default one back, so tests that run later
 * see the standard terminal.
 */
using System.Threading;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer;
using MPosServer.Gateway;

namespace PaymentTerminalTest
{
    /// <summary>
    /// The terminal (device 1) through the gateway, the connection layer and MessageDispatcher, with
    /// the terminal stand-in on the other end of the link.
    /// </summary>
    [TestClass]
    public class TerminalTest
    {
        /// <summary>
        /// Sends the status, device, id, TID, version, info and update queries one after another
        /// over the same client and asserts each one. It returns the info reply so that callers can
        /// also check the TID slots beyond the first; tids defaults to 1 for the single-TID stub.
        /// </summary>
        private static GetPosInfoCommand.GetPosInfoResponse assertInformation(GatewayClient client, string serial, string tid, string softwareVersion, int tids = 1)
        {
            Assert.AreEqual((int)PosStatusCode.POS_STATUS_OPERATIVE, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS));
            Assert.AreEqual((int)DeviceType.DEVICE_TYPE_JALRERA_D200, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS));
            // The POS id is the serial with a prefix, e.g. serial "40000017" must come back as
            // "MPAY-40000017", while the info reply's matricola below must be "MT40000017".
            Assert.AreEqual("MPAY-" + serial, client.call<GetPosIdCommand.GetPosIdResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSID).posId);
            Assert.AreEqual(tid, client.call<GetTerminalIdCommand.GetTerminalIdResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTERMINALID).terminalId);
            Assert.AreEqual(softwareVersion, client.call<GetPosSoftwareVersionCommand.GetPosSoftwareVersionResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREVERSION).posSoftwareVersion);
            // Only checks that the gateway's own software version is non-empty, because the
            // expected value is not set by the stub's arguments.
            Assert.IsFalse(string.IsNullOrEmpty(client.call<GetSoftwareVersionCommand.GetSoftwareVersionResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREVERSION).softwareVersion));

            GetPosInfoCommand.GetPosInfoResponse info = client.call<GetPosInfoCommand.GetPosInfoResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSINFO);
            Assert.AreEqual(softwareVersion, info.softwareRelease);
            Assert.AreEqual("MT" + serial, info.matricola);
            Assert.AreEqual(tids, info.numTids);
            Assert.AreEqual(tid, info.tids[0].tid);
            Assert.AreEqual((int)PosStatusCode.POS_STATUS_OPERATIVE, info.tids[0].posStatusCode);
            Assert.AreEqual("978", info.tids[0].currency);

            // A running value of 0 is expected, because no update is started anywhere in these
            // tests.
            GetSWUpadateInfo.GetSWUpdateInfoResponse update = client.call<GetSWUpadateInfo.GetSWUpdateInfoResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREUPDATEINFO);
            Assert.AreEqual(0, update.running);
            return info;
        }

        [TestMethod]
        public void connectAndReadTheTerminalInformation()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                assertInformation(client, TestHost.SERIAL, TestHost.TID, TestHost.SOFTWARE_VERSION);

                // disconnected and connected again at once, while the keeper of the first
                // connection still sleeps: the new connection comes up and stays up once that
                // keeper has ended
                client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT);
                // Builds the CONNECT request by hand and only asserts that it was accepted (1);
                // the connection events are read by the polling loop below instead.
                ConnectCommand.ConnectCommandStruct connect = new ConnectCommand.ConnectCommandStruct();
                connect.commandBase = GatewayClient.header(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CONNECT);
                connect.deviceType = 1;
                Assert.AreEqual(1, client.callForInt(connect));
                bool connected = false;
                // Polls for the whole 150 × 100 ms (about 15 s) even after the connection event
                // has arrived, so that a CONNECTIONERROR raised when the old keeper ends still
                // fails the test. The connected flag is ORed because the POSCONNECTION event is
                // seen only once.
                for (int i = 0; i < 150; i++)
                {
                    int posEvent = client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETEVENT);
                    Assert.AreNotEqual((int)MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CONNECTIONERROR, posEvent);
                    connected |= posEvent == (int)MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION;
                    Thread.Sleep(100);
                }
                Assert.IsTrue(connected);
                assertInformation(client, TestHost.SERIAL, TestHost.TID, TestHost.SOFTWARE_VERSION);

                client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT);
                // The status is read only after STATUSCHANGED has arrived, since the disconnect
                // call may return before the status has moved to DISCONNECTED.
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED);
                Assert.AreEqual((int)PosStatusCode.POS_STATUS_DISCONNECTED, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS));
            }
        }

        /// <summary>
        /// The terminal goes away and a terminal with other values comes back on the same link: the
        /// drop is reported, the layer reconnects by itself and serves the new values.
        /// </summary>
        [TestMethod]
        public void aDroppedLinkIsReportedAndReconnected()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                // Killing the stub process drops the link from the terminal side, with no
                // disconnect command sent through the gateway.
                TestHost.stopTerminal();
                try
                {
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CONNECTIONERROR);
                    Assert.AreEqual((int)PosStatusCode.POS_STATUS_DISCONNECTED, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS));
                    // The connection error code only has to be non-zero; its exact value is not
                    // asserted.
                    Assert.AreNotEqual(0, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCONNECTIONERROR));

                    // its second TID is still to configure: that slot reports its own status
                    TestHost.startTerminal("40000099", "30009876,30009877", "3.0.7", "--gtstatus", "30,11");
                    // Both events are awaited in this order before the queries, so that the
                    // information is read only after the new terminal's status has come in.
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION);
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED);
                    GetPosInfoCommand.GetPosInfoResponse info = assertInformation(client, "40000099", "30009876", "3.0.7", 2);
                    Assert.AreEqual("30009877", info.tids[1].tid);
                    Assert.AreEqual((int)PosStatusCode.POS_STATUS_TO_CONFIGURE, info.tids[1].posStatusCode);
                }
                finally
                {
                    // Runs even when an assertion above fails, so the stub started with other
                    // values is never left running for the tests that come later.
                    TestHost.stopTerminal();
                    TestHost.startTerminal(TestHost.SERIAL, TestHost.TID, TestHost.SOFTWARE_VERSION);
                }
            }
        }
    }
}
