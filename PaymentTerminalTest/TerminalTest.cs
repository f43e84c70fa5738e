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
        private static void assertInformation(GatewayClient client, string serial, string tid, string softwareVersion)
        {
            Assert.AreEqual((int)PosStatusCode.POS_STATUS_OPERATIVE, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS));
            Assert.AreEqual((int)DeviceType.DEVICE_TYPE_JALRERA_D200, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS));
            Assert.AreEqual("MPAY-" + serial, client.call<GetPosIdCommand.GetPosIdResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSID).posId);
            Assert.AreEqual(tid, client.call<GetTerminalIdCommand.GetTerminalIdResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTERMINALID).terminalId);
            Assert.AreEqual(softwareVersion, client.call<GetPosSoftwareVersionCommand.GetPosSoftwareVersionResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSOFTWAREVERSION).posSoftwareVersion);
            Assert.IsFalse(string.IsNullOrEmpty(client.call<GetSoftwareVersionCommand.GetSoftwareVersionResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREVERSION).softwareVersion));

            GetPosInfoCommand.GetPosInfoResponse info = client.call<GetPosInfoCommand.GetPosInfoResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSINFO);
            Assert.AreEqual(softwareVersion, info.softwareRelease);
            Assert.AreEqual("MT" + serial, info.matricola);
            Assert.AreEqual(1, info.numTids);
            Assert.AreEqual(tid, info.tids[0].tid);
            Assert.AreEqual("978", info.tids[0].currency);

            GetSWUpadateInfo.GetSWUpdateInfoResponse update = client.call<GetSWUpadateInfo.GetSWUpdateInfoResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETSOFTWAREUPDATEINFO);
            Assert.AreEqual(0, update.running);
        }

        [TestMethod]
        public void connectAndReadTheTerminalInformation()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                assertInformation(client, TestHost.SERIAL, TestHost.TID, TestHost.SOFTWARE_VERSION);
                client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_DISCONNECT);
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
                TestHost.stopTerminal();
                try
                {
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_CONNECTIONERROR);
                    Assert.AreEqual((int)PosStatusCode.POS_STATUS_DISCONNECTED, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSSTATUS));
                    Assert.AreNotEqual(0, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCONNECTIONERROR));

                    TestHost.startTerminal("40000099", "30009876", "3.0.7");
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_POSCONNECTION);
                    client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STATUSCHANGED);
                    assertInformation(client, "40000099", "30009876", "3.0.7");
                }
                finally
                {
                    TestHost.stopTerminal();
                    TestHost.startTerminal(TestHost.SERIAL, TestHost.TID, TestHost.SOFTWARE_VERSION);
                }
            }
        }
    }
}
