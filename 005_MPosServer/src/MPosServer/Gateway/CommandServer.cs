using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using MPos.ConnectionLayer;
using MPos.ConnectionLayer.Common;

namespace MPosServer.Gateway
{
    /// <summary>
    /// TCP server for the gateway's client: serves one client at a time, hands each block read to
    /// the recipient's [WlanDataReceived] method, calls its [WlanConnectionDropped] method when the
    /// client goes away, then accepts the next client.
    /// </summary>
    public class CommandServer
    {
        private const int READ_BUFFER_SIZE = 65536;

        private Logger logger = new Logger("CommandServer");
        private int tcpPort;
        private TcpListener listener;
        private Socket client;

        public void setTcpPort(int tcpPort)
        {
            this.tcpPort = tcpPort;
        }

        /// <summary>
        /// Starts listening and returns; clients are served on a background thread.
        /// </summary>
        public void start(object recipient)
        {
            MethodInfo dataReceived = Utility.findMethodWithAnnotation(typeof(WlanDataReceivedAttribute), recipient);
            MethodInfo connectionDropped = Utility.findMethodWithAnnotation(typeof(WlanConnectionDroppedAttribute), recipient);
            listener = new TcpListener(IPAddress.Any, tcpPort);
            listener.Start();
            logger.info("listening on port " + tcpPort);
            Thread thread = new Thread(() => serve(recipient, dataReceived, connectionDropped));
            thread.IsBackground = true;
            thread.Start();
        }

        private void serve(object recipient, MethodInfo dataReceived, MethodInfo connectionDropped)
        {
            byte[] readBuffer = new byte[READ_BUFFER_SIZE];
            while (true)
            {
                client = listener.AcceptSocket();
                logger.info("client connected");
                try
                {
                    int read;
                    while ((read = client.Receive(readBuffer)) > 0)
                    {
                        byte[] block = new byte[read];
                        Array.Copy(readBuffer, block, read);
                        dataReceived?.Invoke(recipient, new object[] { block });
                    }
                }
                catch (Exception e)
                {
                    logger.error("client connection error: " + e.Message);
                }
                client.Close();
                connectionDropped?.Invoke(recipient, null);
            }
        }

        public void send(byte[] data)
        {
            client.Send(data);
        }
    }
}
