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
        private static string text(GatewayClient client, CommandType type)
        {
            return client.call<GetPosIdCommand.GetPosIdResponse>(type).posId;
        }

        [TestMethod]
        public void connectAndReadTheTerminalInformation()
        {
            using (GatewayClient client = new GatewayClient())
            {
                GatewayTest.connect(client, 1);
                Assert.AreEqual((int)DeviceType.DEVICE_TYPE_JALRERA_D200, client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS));
                Assert.AreEqual("MPAY-" + TestHost.SERIAL, text(client, CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETPOSID));
            }
        }
    }
}
