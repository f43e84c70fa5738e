/*
 * Serial-port transport for StreamServer. openConnection configures and opens the port, then
 * exposes its base stream as both input and output, so the base class reader loop and send share
 * one stream.
 */
using System;
using System.IO.Ports;
using InTheHand.Net;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;

namespace MPos.ConnectionLayer
{
	public class SerialPortStreamServer : StreamServer
	{
		private Logger logger = new Logger("ConnectionLayer:SerialPortStreamServer");

		private SerialPort serialPort = new SerialPort();

		private int baudRate = 115200;
		private String portName;
		private int dataBits = 8;
		private String stopBits = "One";
		private String parity = "None";
		private ConnectionErrorCode connectionErrorCode;

		public override void initializeAnnotations()
		{
			// StreamServer uses these types to find which recipient methods to invoke on data
			// received and on connection dropped.
			dataReceivedAnnotationType = typeof(BluetoothDataReceivedAttribute);
			connectionDroppedAnnotationType = typeof(BluetoothConnectionDroppedAttribute);
		}

		public override ConnectionErrorCode getConnectionErrorCode()
		{
			return connectionErrorCode;
		}

		public override bool openConnection()
		{
			this.serialPort.PortName = portName;
			this.serialPort.BaudRate = baudRate;
			this.serialPort.DataBits = dataBits;
			// Only "One" stop bits and "None" parity are mapped; any other string leaves the
			// SerialPort's current setting untouched.
			if (stopBits.Equals("One")) {
				this.serialPort.StopBits = StopBits.One;
			}
			if (parity.Equals ("None")) {
				this.serialPort.Parity = Parity.None;
			}
			this.serialPort.ReadTimeout = 500;
			try {
				serialPort.Open();
				outputStream = serialPort.BaseStream;
				inputStream = serialPort.BaseStream;
				logger.info("connected");
				return true;
			} catch (Exception e) {
				logger.error ("not connected " + e.Message);
			}
			// Reached only if opening throws; the error code is set only here, so a later
			// successful open leaves it unchanged.
			connectionErrorCode = ConnectionErrorCode.CONNECTION_ERROR_INTERFACE_NOT_ENABLED;
			logger.error ("not connected ");
			return false;
		}

		public override void closeConnection()
		{
			try
			{
				serialPort.Close();
			}
			catch (Exception e)
			{
				logger.error("close error: caught exception: " + e.Message);
			}
		}

		public void setPortName(string portName)
		{
			this.portName = portName;
		}
	}
}
