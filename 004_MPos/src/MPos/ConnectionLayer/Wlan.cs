/*
 * TCP transport for StreamServer. setIpAddress normalizes the host, and openConnection connects a
 * socket synchronously. Two NetworkStream wrappers over that socket then serve as input and output
 * for the base class reader loop and send.
 */
using System;
using System.Threading.Tasks;
using MPos.ConnectionLayer.Common;
using System.Net.Sockets;
using System.Net;

namespace MPos.ConnectionLayer {

	public class Wlan : StreamServer {
		private Logger logger = new Logger("ConnectionLayer:Wlan");
		private string ipAddress;
		private int tcpPort;
		private Socket socket;
		private bool connected;
		
		public void setIpAddress(string ipAddress) {
			// Stores the decimalized form, which is the value openConnection later resolves.
			this.ipAddress = IpUtility.decimalizeIpAddress(ipAddress);
			logger.info("setIpAddress: decimalized IP address: " + this.ipAddress);
		}

		public string getIpAddress() {
			return ipAddress;
		}

		public void setTcpPort(int tcpPort) {
			this.tcpPort = tcpPort;
		}

		public int getTcpPort() {
			return tcpPort;
		}

		public override void initializeAnnotations() {
			dataReceivedAnnotationType = typeof(WlanDataReceivedAttribute);
			connectionDroppedAnnotationType = typeof(WlanConnectionDroppedAttribute);
		}

		public override ConnectionErrorCode getConnectionErrorCode() {
			// Fixed value; unlike the serial transport, no error code is recorded when opening
			// fails.
			return ConnectionErrorCode.CONNECTION_ERROR_SERVICE_NONE;
		}

		public override bool openConnection() {
			// Blocks on the async connect and returns the connected flag set inside
			// openConnectionAsync.
			openConnectionAsync().Wait();
			return connected;
		}

		private async Task openConnectionAsync() {
			connected = false;
			socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
			// Uses the first address the resolver returns. If there is none, the [0] index throws,
			// and the Wait in openConnection rethrows it wrapped in an AggregateException.
			IPEndPoint ep = new IPEndPoint(Dns.GetHostAddresses(ipAddress)[0], tcpPort);
			await BeginConnect(ep);
			if (socket.Connected) {
				logger.info("Wlan connection established");
				outputStream = new NetworkStream(socket);
				inputStream = new NetworkStream(socket);
				connected = true;
			} else {
				logger.error("Wlan open connection error");
				connected = false;
			}
		}

		private async Task BeginConnect(IPEndPoint ep) {
			await Task.Factory.StartNew(() => {
				try {
					// Connect errors are logged and swallowed, so a failure shows up only as
					// socket.Connected being false afterwards.
					socket.Connect(ep);
				} catch (Exception e) {
					logger.error ("connect socket error: " + e.Message);
				}
			});
		}

		public override void closeConnection() {
			try {
				inputStream.Dispose();
			} catch (Exception e) {
				logger.error("close error: shutdownInput: caught exception: " + e.Message);
			}

			try {
				outputStream.Dispose();
			} catch (Exception e) {
				logger.error("close error: shutdownOutput: caught exception: " + e.Message);
			}

			try {
				socket.Dispose();
			} catch (Exception e) {
				logger.error("close error: close: caught exception: " + e.Message);
			}
		}
	}
}
