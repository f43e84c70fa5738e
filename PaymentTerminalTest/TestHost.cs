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
        public const int TERMINAL_PORT = 20517;

        /// <summary>Replies to result commands asked before any operation ran.</summary>
        public static GetTransactionResultCommand.TransactionResultStruct firstTransactionResult;
        public static GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse firstCardInteractionResult;
        public static int firstCurrentPos;

        [AssemblyInitialize]
        public static void start(TestContext context)
        {
            EthernetStreamServer link = new EthernetStreamServer();
            link.setIpAddress("127.0.0.1");
            link.setTcpPort(TERMINAL_PORT);
            MobilePosAdapterGateway gateway = new MobilePosAdapterGateway();
            gateway.setPosStreamServer(link);
            gateway.start();

            using (GatewayClient client = new GatewayClient())
            {
                firstTransactionResult = client.call<GetTransactionResultCommand.TransactionResultStruct>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETTRANSACTIONRESULT);
                firstCardInteractionResult = client.call<GetCardInteractionResultCommand.GetCardInterctionResultCommandResponse>(CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT);
                client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_STARTUP);
                client.waitEvent(MobilePosAdapterEvent.MOBILE_POS_ADAPTER_EVENT_STARTED);
                firstCurrentPos = client.callForInt(CommandType.MOBILEPOSADAPERCOMMANDTYPE_GETCURRENTPOS);
            }
        }
    }
}
