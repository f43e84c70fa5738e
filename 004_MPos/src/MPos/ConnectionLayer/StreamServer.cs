/*
 * Base class for byte-stream connections. A background task reads the stream into a shared
 * CLBuffer and tells a recipient object about events by calling its methods marked with attribute
 * types that each subclass picks. open stores the recipient, creates a Handler, calls the subclass
 * openConnection and, on success, starts streamReaderLoop; callers then drain received bytes
 * through read. When the stream ends or a read fails, the loop clears the buffer and calls
 * onConnectionDropped, which closes the server and posts the dropped callback. Buffer access and
 * close are serialized on the handler's lock.
 */
using System;
using System.Threading.Tasks;
using MPos.ConnectionLayer.Common;

namespace MPos.ConnectionLayer
{
	using System.Reflection;
	using Stream = System.IO.Stream;
	using Exception = System.Exception;

	public abstract class StreamServer
	{
		public enum StreamServerStatus { 
			STREAM_SERVER_DISCONNECTED,
			STREAM_SERVER_CONNECTING,
			STREAM_SERVER_CONNECTED
		};
		/// <summary>
		/// Starts as DISCONNECTED, the enum's first value; close and onConnectionDropped check it
		/// so the server is not closed twice.
		/// </summary>
		private StreamServerStatus streamServerStatus;
		protected Stream outputStream;
		protected Stream inputStream;

		private CLBuffer inputBuffer = new CLBuffer();
		private Logger logger = new Logger("ConnectionLayer:StreamServer");

		private Handler handler;
		private Object recipientObject;
		private Task inputStreamReader;
		
		protected Type dataReceivedAnnotationType;
		protected Type connectionDroppedAnnotationType;
		private object openLock = new object();
		
		public StreamServer()
		{
			// Calls the subclass override from the base constructor, before any subclass
			// constructor body has run, so overrides must not rely on state set there.
			initializeAnnotations();
		}

		public StreamServerStatus getStreamServerStatus()
		{
			return streamServerStatus;
		}

		public bool open(object recipientObject)
		{
			lock (openLock) {
				// The previous reader task must finish, which happens when its loop ends on end of
				// stream or a read error, before a new recipient and handler replace the old ones.
				waitForInputStreamReaderTermination ();
				this.recipientObject = recipientObject;
				handler = new Handler();
				streamServerStatus = StreamServerStatus.STREAM_SERVER_CONNECTING;
				if (openConnection()) {
					streamServerStatus = StreamServerStatus.STREAM_SERVER_CONNECTED;
					inputStreamReader = startInputStreamReader ();
					return true;
				}
				streamServerStatus = StreamServerStatus.STREAM_SERVER_DISCONNECTED;
				return false;
			}
		}

		private void waitForInputStreamReaderTermination ()
		{
			if (inputStreamReader != null) {
				logger.info ("waitForInputStreamReaderTermination: start waiting for InputStreamReader termination...");
				try {
					// The task ends when the loop itself ends.
					inputStreamReader.Wait ();
					logger.info ("waitForInputStreamReaderTermination: InputStreamReader terminated");
				} catch (Exception e) {
					logger.error ("waitForInputStreamReaderTermination: caught exception: " + e.Message);
				}
			} else {
				logger.info ("waitForInputStreamReaderTermination: no previoulsy started InputStreamReader");
			}
		}

		public abstract void initializeAnnotations();

		public abstract bool openConnection();

		public abstract ConnectionErrorCode getConnectionErrorCode();

		public void close()
		{
			// Requires open to have been called first, because the handler whose lock is taken
			// here is created in open.
			lock (handler.getLock()) {
				logger.info("closing connection...");
				if (streamServerStatus == StreamServerStatus.STREAM_SERVER_DISCONNECTED)
				{
					logger.warn("connection already close");
					return;
				}
				// Status changes before the streams are disposed, so the onConnectionDropped that
				// follows from the reader loop sees DISCONNECTED and neither closes nor notifies
				// again.
				streamServerStatus = StreamServerStatus.STREAM_SERVER_DISCONNECTED;
				handler.dispose();
				closeStreamReader();
				closeConnection();
			}
		}

		private void closeStreamReader()
		{
			logger.info("closing StreamReader...");
			try
			{
				inputStream.Dispose();
			}
			catch (Exception e)
			{
				logger.error("close error: inputStream: caught exception: " + e.Message);
			}
				
			try
			{
				outputStream.Dispose();
			}
			catch (Exception e)
			{
				logger.error("close error: outputStream: caught exception: " + e.Message);
			}
			logger.info("StreamReader closed");
		}

		public abstract void closeConnection();

		/// <summary>
		/// Declared async void, so the call returns before the write finishes; write failures are
		/// only logged and never reach the caller.
		/// </summary>
		public async void send(byte[] byteArray)
		{
			try
			{
				await outputStream.WriteAsync(byteArray, 0, byteArray.Length);
			}
			catch (Exception e)
			{
				logger.error("send error: caught exception: " + e.Message);
			}
		}

		public byte[] read()
		{
			return readFromInputBuffer(-1);
		}

		public byte[] read(int maxBytes)
		{
			return readFromInputBuffer(maxBytes);
		}

		private void resetInputBuffer()
		{
			logger.info("input buffer reset");
			inputBuffer.clear();
		}

		protected void appendToInputBuffer(byte[] byteArray, int size)
		{
			lock (handler.getLock())
			{
				inputBuffer.appendDataBlock(byteArray, size);
			}
		}

		private byte[] readFromInputBuffer(int maxBytes)
		{
			lock (handler.getLock())
			{
				// A negative maxBytes takes the readDataBlock overload with no limit. The whole
				// read runs under the handler lock that the reader loop also holds while
				// appending.
				inputBuffer.setDataBlockPointer(0);
				byte[] byteArray;
				if (maxBytes < 0)
				{
					byteArray = inputBuffer.readDataBlock();
				}
				else
				{
					byteArray = inputBuffer.readDataBlock(maxBytes);
				}

				inputBuffer.deleteBefore();
				return byteArray;
			}
		}

		private void onDataReceived()
		{
			handler.post(doNotifyDataReceivedEventToRecipientThread());
		}

		protected void onConnectionDropped()
		{
			lock (handler.getLock())
			{
				if (streamServerStatus != StreamServerStatus.STREAM_SERVER_DISCONNECTED) {
					logger.info("connection dropped detected: try closing stream server");
					close();
					handler.post(doConnectionDroppedEventToRecipientThread());
				} else {
					logger.info("stream server alreay closed: connection dropped not notified");
				}
			}
		}

		private Runnable doNotifyDataReceivedEventToRecipientThread()
		{
			return new Runnable(() =>
			{
				notifyEventToRecipient(dataReceivedAnnotationType);
			});
		}

		private Runnable doConnectionDroppedEventToRecipientThread()
		{
			return new Runnable(() =>
			{
				notifyEventToRecipient(connectionDroppedAnnotationType);
			});
		}

		/// <summary>
		/// Looks up the recipient method carrying the given attribute and invokes it with no
		/// arguments. A missing method, or one that throws, is only logged.
		/// </summary>
		private void notifyEventToRecipient(Type annotationType)
		{
			MethodInfo methodInfo = Utility.findMethodWithAnnotation(annotationType, recipientObject);
			if (methodInfo != null)
			{
				logger.info("notify " + annotationType.Name + " event to the method " +
				       recipientObject.GetType().Name + "." + methodInfo.Name);
				try
				{
					methodInfo.Invoke(recipientObject, new object[0]);
				}
				catch (Exception e)
				{
					logger.error("failed " + annotationType.Name + " notify: " + e.Message);
				}
			}
			else
			{
				logger.error("annotation " + annotationType.Name + " not found");
			}
		}

		private async Task streamReaderLoop()
		{
			logger.info("start streamReaderLoop");
			while (true) {
				try
				{
					logger.debug("waiting for data");
					// A new 16384-byte buffer is used for each read, and only the first bytesRead
					// bytes are copied out; for example, a 37-byte read appends a 37-byte array.
					byte[] buffer = new byte[16384];
					Int32 bytesRead = await inputStream.ReadAsync(buffer, 0, 16384);
					// Zero bytes means the remote end closed the stream, which ends the loop just
					// as an exception does.
					if (bytesRead == 0)
					{
						break;
					}
					byte[] byteArray = new byte[bytesRead];
					Array.Copy(buffer, byteArray, bytesRead);
					appendToInputBuffer(byteArray, bytesRead);
					logger.info("streamReaderLoop: received " + bytesRead.ToString() + " bytes");
					onDataReceived();
				}
				catch (Exception e)
				{
					logger.warn ("read: " + e.Message);
					break;
				}
			}
			// Cleared after the loop ends, so any received data not yet read when the connection
			// ends is discarded.
			resetInputBuffer();
			onConnectionDropped();
			logger.info("end streamReaderLoop");
		}

		private async Task startInputStreamReader()
		{
			// StartNew with an async delegate yields a Task<Task>. Unwrap makes the awaited task
			// complete only when the loop itself ends; open stores this task and a later open
			// waits on it.
			await Task.Factory.StartNew(() =>
			{
				return streamReaderLoop();
			}).Unwrap();
		}
	}
}
