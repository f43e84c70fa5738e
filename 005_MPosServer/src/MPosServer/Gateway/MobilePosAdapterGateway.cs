/*
 * Receives command blocks from the connection, finds the command object that handles each one and
 * sends back its reply. Each incoming block is appended to a CLBuffer and offered to the entries
 * of the commands array in order, until one entry's run returns true. That command's getResponse
 * bytes are then sent through the CommandServer, and the buffer is cleared. The command objects
 * are created once and reused for every request, so any state they keep between run and
 * getResponse lasts until the next request of that type.
 */
using System.Net.Sockets;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    class MobilePosAdapterGateway
    {
        private const int RECEIPT_MAX_ROWS_NUMBER = 200;

        private Logger logger = new Logger("MobilePosAdapterGateway");

        private CommandServer server = new CommandServer();

        private Handler handler;

        private MPos.ConnectionLayer.Common.CLBuffer buffer = new MPos.ConnectionLayer.Common.CLBuffer();

        /// <summary>
        /// Order matters here. runCommand stops at the first command whose run accepts the buffer,
        /// so of two commands accepting the same type, only the earlier one would ever run.
        /// </summary>
        private Command[] commands = new Command[]
           {
                new StartupCommand(),
                new ShutdownCommand(),
                new IsStartedUpCommand(),
                new ConnectCommand(),
                new DisconnectCommand(),
                new CloseSessionCommand(),
                new GetConnectionErrorCodeCommand(),
                new GetCloseSessionResultCommand(),
                new GetCurrentPosCommand(),
                new GetPosInfoCommand(),
                new GetSWUpadateInfo(),
                new GetPosIdCommand(),
                new GetTerminalIdCommand(),
                new ShowPosMenuCommand(),
                new GetEventCommand(),
                new GetPosStatusCommand(),
                new PaymentCommand(),
                new CustomizedPaymentCommand(),
                new ReversePaymentCommand(),
                new DllCommand(),
                new PosSoftwareUpdateCommandPDM(),
				new PosSoftwareUpdateCommand(),
                new PosSoftwareUpdateCommandWiFi(),
                new GetPosSoftwareUpdateResultCommand(),
                new GetPaymentResultCommand(),
                new GetReversalResultCommand(),
                new GetDllResultCommand(),
                new GetLastTransactionResultCommand(),
                new GetSoftwareVersionCommand(),
                new GetPosSoftwareVersionCommand(),
                new GetServiceOperationReceiptCommand(),
                new OnCustomizedPaymentStartedCommand(),
                new OnCustomizedPaymentStoppedCommand(),
                new MobilePosAdapterServer.CancelTransactionCommand(),
                new MobilePosAdapterServer.RefundCommand(),
                new MobilePosAdapterServer.PreAuthorizationCommand(),
                new MobilePosAdapterServer.TotalsSessionCommand(),
                new DataAcquisitionCommand(),
                new GetDataAcquisitionResultCommand(),
                new CardInteractionCommand(),
                new GetCardInteractionResultCommand(),
                new PosWifiOpCommand(),
                new SendFileRequestToPosCommand(),
                new GetPosWifiOpReqResultCommand(),
                new SetUserIdCommand(),
                new GetPreAuthResultCommand(),
                new GetRefundResultCommand(),
                new GetTotalResultCommand(),
                new GetRebootResultCommand(),
                new GetTransactionResultCommand(),
                new GetStatusMessageResult(),
                new GetCardInteractionResultAsciiCommand(),
                new RebootCommand(),
                new ReverseReactivePaymentCommand()
           };

        public MobilePosAdapterGateway()
        {
        }

        /// <summary>
        /// Program calls setPosStreamServer before this. The command server listens on the fixed
        /// TCP port 10000 and is given this gateway instance.
        /// </summary>
        public void start()
        {
            handler = new Handler();
            server.setTcpPort(10000);
            server.start(this);
        }

        public void setPosStreamServer(StreamServer streamServer)
        {
            // This only forwards the stream server to the adapter singleton; the gateway keeps no
            // reference to it.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().setPosStreamServer(streamServer);
        }

        // When receiving data on wlan-connection
        [WlanDataReceived]
        public void onWlanDataReceived(byte[] bufferReceived)
        {
            logger.trace("command received");

            // append data received in buffer and
            // try to execute command when received command is complete
            buffer.appendDataBlock(bufferReceived);
            // Each received block is handled as one whole command. The buffer is cleared
            // afterwards even when no handler matched or a handler threw, so partial data is
            // never carried into the next block.
            try
            {
                runCommand();
            }
            finally
            {
                buffer.clear();
            }
        }

        // When connection has dropped
        [WlanConnectionDropped]
        public void onWlanConnectionDropped()
        {
            // A dropped connection is only logged. The buffer and the commands' stored state are
            // left as they are.
            logger.info("onWlanConnectionDropped");
        }

        // Run the command contained in the buffer
        private bool runCommand()
        {
            // An empty buffer skips the search and is logged as unknown, the same as a block that
            // no command accepts.
            if (buffer.getSize() > 0)
            {
                foreach (Command cmd in this.commands)
                {
                    // A command that returns false has not acted, so the next one can still try.
                    // The first command to return true has already called the adapter.
                    if (cmd.run(buffer.getDataBuffer()))
                    {
                        // getResponse is called on the same instance right after run. This is how
                        // commands that store results in fields pass them into the reply.
                        server.send(cmd.getResponse());
                        return true;
                    }
                }
            }
            // This point is reached for an empty buffer and also when every command declined, for
            // example on an unknown type or a block shorter than the matching command's struct.
            logger.error("MobilePosAdapterGateway C#: command unknown");
            return false;
        }
    }
}
