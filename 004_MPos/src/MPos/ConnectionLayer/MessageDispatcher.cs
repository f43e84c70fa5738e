/*
 * Drives a request/response protocol with a POS over a Bluetooth StreamServer, and relays the
 * POS's own network traffic through a Wlan link when the POS asks for it. Each public operation
 * (payment, refund, dll, closeSession and so on) hands performOperation four lambdas: one builds
 * and sends a JalreraMessage, and the others fill a result field from the response, on a timeout,
 * or when the POS is busy. The calling thread then waits on operationCompletedLock. Meanwhile
 * onBluetoothDataReceived parses incoming bytes, acknowledges them, drops repeated counters, and
 * either handles the message itself or stores it in operationResponseMessage and pulses the
 * waiter. Status and identity fields shared by both threads sit behind small lock objects that
 * init creates, so init must run before connectPos.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer.Common;
using MPos.ConnectionLayer.Plugin;
using MobilePosAdapter;
using static MobilePosAdapter.StaticStatus;

namespace MPos.ConnectionLayer
{
	
 /// This class manages the communication layer dispatching and parsing messages.
 /// When the class is initialized the connection with the POS is started and kept alive untill a call to close. 
	public class MessageDispatcher : PosPlugin
	{
		/// <summary>
		/// Second link, opened only when the POS sends a type-A connection request. Data the POS
		/// asks to send (type B) or read (type C) goes through it, and it is closed on a type-D
		/// request or before a new connection is opened.
		/// </summary>
		Wlan wlan = new Wlan();
		/// <summary>
		/// Link to the POS, set by setPosStreamServer before connectPos. Every outgoing message
		/// ends in its send. onBluetoothDataReceived drains its read until it returns an empty
		/// array.
		/// </summary>
		StreamServer bluetooth;

		/// <summary>
		/// Message under construction. Each send helper replaces it, adds the header through
		/// addHeaderDataToMessageToSend, adds its fields and then serializes it in
		/// sendMessageToPos.
		/// </summary>
		JalreraMessage messageToSend;
		// Held while a message is built and sent from a thread other than the receive thread, and
		// by the receive thread's acknowledges, so that two of them never share messageToSend.
		object messageToSendLock = new object();
		/// <summary>
		/// Message most recently parsed on the receive thread. The type A/B/C/D handlers,
		/// refreshStatusFromEndSessionMessage and buildStatusMessageResult all read their fields
		/// from it, so each one must run before the next message is parsed.
		/// </summary>
		JalreraMessage receivedMessage;
		
		/// <summary>
		/// Outgoing sequence number. init sets it to 0, and it is incremented once per message
		/// built, acknowledges and retries included.
		/// </summary>
		int messageCounter;
		/// <summary>
		/// Counter of the last accepted incoming message. It starts at -1 so that the first message
		/// from the POS is not taken for a repeat.
		/// </summary>
		int lastReceivedMessageCounter;
		
		JalreraMessageBuilder jalreraMessageBuilder;
		JalreraMessageParser jalreraMessageParser;
		
		/// <summary>
		/// Monitor on which open waits, for up to 10 s after authentication, for the end-session
		/// message (type 17). The receive thread pulses it after refreshing the status.
		/// </summary>
		object endSessionLock;
		/// <summary>
		/// Overall POS state. It is read and written only under bufferedPosStatusCodeLock.
		/// performOperation uses it as a compare-and-set gate to claim OPERATION_IN_PROGRESS, and
		/// connectPos proceeds only from DISCONNECTED.
		/// </summary>
		PosStatusCode bufferedPosStatusCode;
		/// <summary>
		/// Status of the five terminal slots GT0 to GT4, derived from each slot's status byte in
		/// the end-session message.
		/// </summary>
		PosStatusCode[] bufferedGtStatusCodes;
		object bufferedPosStatusCodeLock;
		object bufferedGtStatusCodeLock;
		object bufferedTIDAbilitationCodeLock;
		/// <summary>
		/// Lets open block until the background Bluetooth connect task has stored its result in
		/// bluetoothConnectionResult and set bluetoothConnectionCompleted.
		/// </summary>
		object openLock;
		public bool bluetoothConnectionResult;
		public bool bluetoothConnectionCompleted;
		
		/// <summary>
		/// Abilitation bitmaps for the five slots, read from the GTnTIDAbilitation fields of the
		/// end-session message.
		/// </summary>
		long[] bufferedTIDAbilitationCodes = new long[5];
		
		/// <summary>
		/// Monitor for operation responses. performOperation and performDownloadOperation hold it
		/// while sending and waiting. The receive thread takes it to store operationResponseMessage
		/// and pulse, and onBluetoothConnectionDropped takes it to wake a waiter after the link is
		/// lost.
		/// </summary>
		object operationCompletedLock;
		/// <summary>
		/// Monitor for the acknowledge (message type 6) of a request.
		/// sendMessageAndWaitForAcknowledge waits on it for 3 s per attempt, and the receive thread
		/// pulses it.
		/// </summary>
		object requestAcknowledgedLock;
		/// <summary>
		/// Copy of the last message passed to the operation side. Every build*Result helper reads
		/// from it, so those helpers give meaningful output only right after the receive thread has
		/// stored a response.
		/// </summary>
		JalreraMessage operationResponseMessage;
		/// <summary>
		/// Reset at the start of each performOperation and set by onBluetoothConnectionDropped. A
		/// waiter woken by that pulse checks it and takes the timeout path instead of reading a
		/// response.
		/// </summary>
		bool bluetoothConnectionDroppedDuringOperation;
		
		/// <summary>
		/// Filled by getLastTransactionResult's response block. It is reset to null before each
		/// request, so a timeout or an unmatched response type returns null.
		/// </summary>
		TransactionResult lastTransactionResult;
			
		/// <summary>
		/// Result slots, one per operation. They are fields rather than locals because the lambdas
		/// given to performOperation assign them. The public method returns the slot after
		/// performOperation finishes.
		/// </summary>
		DllResult dllResult;
		CloseSessionResult closeSessionResult;
		PaymentResult paymentResult;
		ReversalResult reversalResult;
		RefundResult refundResult;
		PreAuthorizationResult preAuthorizationResult;
		TotalsResult totalsResult;

        DataAcquisitionResult dataAcquisitionResult;
        CardInteractionResultExt cardInteractionResult;
        PosWifiOpReqResult posWifiOpReqResult;

        /// <summary>
        /// Terminal ids of the five slots. Each end-session message refreshes them, and dll
        /// overwrites slot 0. Slot 0 is the default terminal id for the menu request, for
        /// placeholder results and for responses that omit terminalId.
        /// </summary>
        string[] bufferedTerminalIds;
		/// <summary>
		/// "MPAY-" followed by the POS serial number from the last end-session message, or ""
		/// before any such message.
		/// </summary>
		string bufferedPosId;
		string bufferedPosSoftwareVersion;
		PosInfo posInfo;
		/// <summary>
		/// Amount of the last payment, refund, preauthorization or customized-payment start.
		/// Placeholder results built after a timeout or busy POS report it as their amount.
		/// </summary>
		int bufferedAmount;
		
		/// <summary>
		/// True while a caller waits inside performOperation or performDownloadOperation. When it
		/// is false, the receive thread treats a response carrying receipt rows as an unsolicited
		/// service receipt instead of a reply.
		/// </summary>
		bool operationInProgress;
		
		/// <summary>
		/// One-slot mailbox for a receipt the POS sent with no operation waiting.
		/// getServiceOperationReceipt hands it out once and clears the present flag.
		/// </summary>
		ServiceOperationReceipt serviceOperationReceipt;
		bool serviceOperationReceiptPresent;
		
		long updateKitFileLength;
		/// <summary>
		/// 0 while more update kit blocks remain, and 1 once the block reaching the end of the file
		/// has been read. The 8014 handler uses it to choose between sending another block and
		/// asking the POS to install.
		/// </summary>
		int lastUpdateKitFileDataBlock;
		/// <summary>
		/// Open update kit file. posSoftwareUpdate opens it for a local update and
		/// sendNextUpdateKitFileDataBlock reads it. It is disposed and set to null once the last
		/// block is read.
		/// </summary>
		FileStream updateKitFileInputStream;
		object posSoftwareUpdateLock;
		/// <summary>
		/// Outcome returned by posSoftwareUpdate. It starts as FAILED for each update, and only
		/// endPosSoftwareUpdate replaces it, while posSoftwareUpdateRunning is true.
		/// </summary>
		PosSoftwareUpdateResultCode posSoftwareUpdateResultCode;
		bool posSoftwareUpdateRunning;
		bool authenticationCompleted;
		/// <summary>
		/// Number of kit bytes sent so far. Each block is sent with the value held before it, so it
		/// marks that block's start in the POS storage, and it is then advanced by the block
		/// length.
		/// </summary>
		long storageOffset;
		/// <summary>
		/// Progress exposed through getSwUpdateInfo: kit size, bytes sent, and a running flag that
		/// the 8013, 8014 and 8015 handlers toggle.
		/// </summary>
		PosSwUpdateInfo swUpdateInfo = new PosSwUpdateInfo();

		String userID;
		/// <summary>
		/// Options of the last prepare-update request. The 8013 handler reads them to pick a remote
		/// start or a local block download.
		/// </summary>
		uint swUpdateOptions;
		/// <summary>
		/// When true, the 8014 and 8015 handlers report through endPosImgShow instead of
		/// endPosSoftwareUpdate. A positive 8013 response sets it back to false.
		/// </summary>
		bool bImgShowOnPos;
		
		ImgShowResultCode imageShowResultCode;
		object imageShowCondition;

		/// <summary>
		/// Mirrors bit 0x80000000 of the capabilities bitmap in the last end-session message.
		/// </summary>
		bool asyncPosSoftwareUpdateSupported;

		private Logger logger = new Logger("ConnectionLayer:MessageDispatcher");

		StatusMessageResult statusMessageResult;
		/// <summary>
		/// Set when a type-31 status message has been parsed into statusMessageResult. Callers read
		/// it with getStatusMessageReceivedFlag and clear it with setStatusMessageReceivedFlag.
		/// </summary>
		bool statusMessageReceivedFlag;
		
		/// <summary>
		/// Set to true when a card-interaction cancel command is sent.
		/// </summary>
		bool notElabResponseAPDU;

		/// <summary>
		/// Transfer in progress. sendFileToTerminal stores it so that performDownloadOperation and
		/// sendSendFileToTerminalRequestToPos can step through its packets.
		/// </summary>
		FileSendRequest fileSendRequest;
		SendFileToTerminalResult sendFileToTerminalResult;

		/// <summary>
		/// Puts all connection state in its starting values and creates every lock object the other
		/// methods synchronize on. It has to run before connectPos; until it does,
		/// getBufferedPosStatusCode reports OPERATION_IN_PROGRESS and connectPos returns false.
		/// </summary>
		public void init()
		{
			logger.info("init");

			messageCounter = 0;
			// -1 so that the first counter received is treated as new.
			lastReceivedMessageCounter = -1;
			
			jalreraMessageBuilder = new JalreraMessageBuilder();
			jalreraMessageParser = new JalreraMessageParser();

			endSessionLock = new Object();
			// DISCONNECTED is the only state from which connectPos goes on to open the link.
			bufferedPosStatusCode = PosStatusCode.POS_STATUS_DISCONNECTED;

			bufferedGtStatusCodes = new PosStatusCode[5];
			
			// Every slot counts as needing configuration until an end-session message reports its
			// status.
			bufferedGtStatusCodes[0] = PosStatusCode.POS_STATUS_TO_CONFIGURE;
			bufferedGtStatusCodes[1] = PosStatusCode.POS_STATUS_TO_CONFIGURE;
			bufferedGtStatusCodes[2] = PosStatusCode.POS_STATUS_TO_CONFIGURE;
			bufferedGtStatusCodes[3] = PosStatusCode.POS_STATUS_TO_CONFIGURE;
			bufferedGtStatusCodes[4] = PosStatusCode.POS_STATUS_TO_CONFIGURE;

			bufferedPosStatusCodeLock = new Object();
			bufferedGtStatusCodeLock = new Object();
			bufferedTIDAbilitationCodeLock = new Object();
			
			openLock = new Object();
			
			operationCompletedLock = new Object();
			requestAcknowledgedLock = new Object();
			bluetoothConnectionDroppedDuringOperation = false;

			bufferedTerminalIds = new String[5];
			
			bufferedTerminalIds[0] = "";
			bufferedTerminalIds[1] = "";
			bufferedTerminalIds[2] = "";
			bufferedTerminalIds[3] = "";
			bufferedTerminalIds[4] = "";

			bufferedPosId = "";
			bufferedPosSoftwareVersion = "";
			posInfo = new PosInfo();
			swUpdateInfo = new PosSwUpdateInfo();
			
			bufferedAmount = 0;

			operationInProgress = false;
			
			serviceOperationReceipt = null;
			serviceOperationReceiptPresent = false;
			
			posSoftwareUpdateLock = new Object();
			posSoftwareUpdateRunning = false;
			
			userID = "";

			statusMessageResult = new StatusMessageResult();

			asyncPosSoftwareUpdateSupported = false;
			statusMessageReceivedFlag = false;
		}
		
		public void setPosStreamServer(StreamServer streamServer)
		{
			bluetooth = streamServer;
		}

        /// <summary>
        /// Connects to the POS by opening the Bluetooth connection and by sending an authentication message to the POS. 
        /// This method must return true before calling any other command.
        /// </summary>
        /// <returns>true when the connection process ends with success, false otherwise.</returns> 
        public bool connectPos(DeviceIdentifier deviceIdentifier)
		{
			logger.info("connectPos");
			
			// A second connect while the state is anything but DISCONNECTED returns false without
			// touching the link. Before init the state reads as OPERATION_IN_PROGRESS, so that
			// case is refused too.
			if(getBufferedPosStatusCode() != PosStatusCode.POS_STATUS_DISCONNECTED) {
				return false;
			}
			
			bool result = open();
			
			// A failed open closes the Bluetooth stream, whether the failure was in the connect,
			// the authentication or the wait for the end-session message.
			if(!result) {
				close();
			}
			
			logger.info("connectPos result=" + result.ToString());
			return result;
		}

        /// <summary>
        /// Returns the last connection error code of the Bluetooth adapter.
        /// </summary>
        public ConnectionErrorCode getConnectionErrorCode()
		{
			// A SERVICE_NONE code from the adapter is reported as SERVICE_NOT_FOUND. Every other
			// code passes through unchanged.
			if(bluetooth.getConnectionErrorCode() == ConnectionErrorCode.CONNECTION_ERROR_SERVICE_NONE) {
				return ConnectionErrorCode.CONNECTION_ERROR_SERVICE_NOT_FOUND;
			} else {
				return bluetooth.getConnectionErrorCode();
			}
		}
		
        /// <summary>
        /// Disconnects from the POS.
        /// </summary>
        public void disconnectPos()
		{
			logger.info("disconnectPos");
			// The state is set to DISCONNECTED before the stream is closed. From then on
			// connectPos may open again, and performOperation skips its status claim.
			setBufferedPosStatusCode(PosStatusCode.POS_STATUS_DISCONNECTED, null);
			
			close();
		}
		
		/// <summary>
		/// Connects in three stages: a background task opens Bluetooth while this thread waits on
		/// openLock; authentication sends message 0x01 and waits for 8001; then this thread waits
		/// up to 10 s for the end-session message. The return value is whether the status has left
		/// DISCONNECTED. During open, only refreshStatusFromEndSessionMessage changes it, so a link
		/// that is connected and authenticated but gets no type-17 message still returns false.
		/// </summary>
		private bool open()
		{
			// Both flags are cleared before the task starts, so a true value left by an earlier
			// attempt cannot skip the wait or be taken as this attempt's result.
			bluetoothConnectionResult = false;
			bluetoothConnectionCompleted = false;
			
			Task.Factory.StartNew(() =>
			{
				logger.info("starting dispatcher task");
				
				Boolean result = bluetooth.open(this);
				
				bluetoothConnectionResult = result;
				if(result) { 
					logger.info("Bluetooth connection established");
				} else {
					logger.error("Bluetooth connection open failed");
				}
				
				// The completion flag is set under the same lock the waiter checks it under, so a
				// pulse that fires before the waiter reaches Monitor.Wait is not lost: the waiter
				// sees the flag and does not wait.
				lock(openLock) {
					bluetoothConnectionCompleted = true;
					Monitor.Pulse(openLock);
				}
	        });
	        
	        lock(openLock) {
	        	if(!bluetoothConnectionCompleted) {
	        		try {
		        		logger.info("waiting for bluetooth connection...");
		        		Monitor.Wait(openLock);
		        	} catch (Exception ex) {
		        		logger.error("bluetooth connection thread terminated: " + ex.Message);
		        	}
	        	}
	        }
	        
	        logger.info("bluetooth connection completed: result=" + bluetoothConnectionResult.ToString());
	        
	        if(bluetoothConnectionResult) {
	        	// endSessionLock is held through the whole authentication exchange. The receive
	        	// thread's type-17 handler also locks it, so it cannot pulse before this thread is
	        	// inside Monitor.Wait, which releases the lock.
	        	lock(endSessionLock) {
	        		if(!authentication())
	        		{
	        			logger.error("authentication failed: doesn't wait for end session message");
	        		} else {
		        		logger.info("authentication succeeded: wait for end session message");
		        		try {
		        			// If 10 s pass with no end-session message, the status stays
		        			// DISCONNECTED and open returns false.
		        			if(!Monitor.Wait(endSessionLock, 10*1000)) 
		        			{
		        				logger.error("timeout waiting end session message 0017: closing connection");
		        			}
		        		} catch (Exception e) {
		        			logger.error("error waiting for end session message 0017: " + e.Message);
		        		}
	        		}
	        	}
	        }

	        // On success the state is OPERATIVE or TO_CONFIGURE, as set by
	        // refreshStatusFromEndSessionMessage.
	        return getBufferedPosStatusCode() != PosStatusCode.POS_STATUS_DISCONNECTED;
		}
		
		public void close()
		{
			// Closes only the Bluetooth stream; the Wlan link is not closed here.
			bluetooth.close();
		}

		//////////////////////////////////////////
		#region METHODS
		//////////////////////////////////////////

        /// <summary>
        /// Returns the POS software version.
        /// </summary>
        public string getPosSoftwareVersion()
		{
			return bufferedPosSoftwareVersion;
		}
		
		public PosSwUpdateInfo getSwUpdateInfo(){
			return swUpdateInfo;
		}

        public PosInfo getPosInfo()
		{
			return posInfo;
		}
		
		public PosStatus getPosStatus()
		{
			PosStatus posStatus = new PosStatus();
			posStatus.setPosStatusCode(getBufferedPosStatusCode());
			
			return posStatus;
		}
		
		public bool isServiceOperationReceiptPresent() 
		{
			return serviceOperationReceiptPresent;
		}
		
		public ServiceOperationReceipt getServiceOperationReceipt()
		{
			// Returns each receipt once: the first call clears the flag, and a second call without
			// a new unsolicited receipt returns null.
			if(!serviceOperationReceiptPresent) {
				return null;
			}

			serviceOperationReceiptPresent = false;
			return serviceOperationReceipt;
		}

        /// <summary>
        /// Return the POS id.
        /// </summary>
        public string getPosId()
		{
			return bufferedPosId;	
		}

        public string getTerminalId()
		{
			// Slot 0. dll overwrites it, and the end-session message refreshes it.
			return bufferedTerminalIds[0];
		}

        public string getTerminalId(int idx)
		{
			// idx must be 0 to 4, since the array has five entries; any other index throws
			// IndexOutOfRangeException.
			return bufferedTerminalIds[idx];
		}

        ///  
        /// Returns the TidAbilitations value  
        public long getTIDAbilitation(int idx)
		{
			return bufferedTIDAbilitationCodes[idx];
		}
		
		/// <summary>
		/// Returns exactly five entries, one per slot, empty terminal ids included. The list that
		/// refreshStatusFromEndSessionMessage stores in posInfo keeps only non-empty ids.
		/// </summary>
		public List<TidInfo> getTIDsInfo()
		{
			List<TidInfo> tidInfoList = new List<TidInfo>();
			TidInfo tidInfo;
			for(int i = 0; i < 5; i++) {
				tidInfo = new TidInfo();
				tidInfo.setTid(getTerminalId(i));
				tidInfo.setPosStatusCodeTid(getBufferedGtStatusCode(i));
				tidInfo.setOriginalIndex(i);
				tidInfo.setTidAbilitations(getBufferedTIDAbilitationCode(i));
				tidInfoList.Add(tidInfo);
			}
			
			return tidInfoList;
		}

        public TransactionResult getLastTransactionResult()
		{
			// Sends request 0x08 with expected type "*", so the first response the receive thread
			// pulses is accepted whatever its type. The response block then picks a builder by the
			// actual type: 8005 payment, 8007 reversal, 8003 dll, 8004 close session, 8029 refund,
			// 8028 preauthorization. Any other type leaves the result null.
			Runnable sendRequestBlock = new Runnable(() =>
			{
				sendGetLastResultRequestToPos();
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				string messageType = operationResponseMessage.getStringFieldValue("messageType");
				logger.info("last transaction message " + messageType + " with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				if(messageType.Equals("8005")) {
					lastTransactionResult = buildPaymentResult(resultCode, new BufferedTransactionParameters());
				} else if(messageType.Equals("8007")){
					lastTransactionResult = buildReversalResult(resultCode, new BufferedTransactionParameters());
				} else if(messageType.Equals("8003")){
					lastTransactionResult = buildDllResult(resultCode, new BufferedTransactionParameters());
				} else if(messageType.Equals("8004")) {
					// For a close-session record, the totals outcome is parsed in base 16 and
					// mapped by remapClosureResult, just as closeSession does.
					int posClosureResult = operationResponseMessage.getIntegerFieldValue("totalsResult", 16);
					CloseSessionResultCode closeResultCode = remapClosureResult(posClosureResult);
					lastTransactionResult = buildCloseSessionResult(resultCode, closeResultCode);
				} else if(messageType.Equals("8029")){
					lastTransactionResult = buildRefundResult(resultCode, new BufferedTransactionParameters());
				} else if(messageType.Equals("8028")){
					lastTransactionResult = buildPreAuthorizationResult(resultCode, new BufferedTransactionParameters());
				}
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
			});

			// Reset before the request, so the empty timeout and busy blocks make the method
			// return null.
			lastTransactionResult = null;
			
			int timeoutSeconds = 5;
			
			this.performOperation("lastTransaction", "*", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);
			
			return lastTransactionResult;
		}

        public void showPosMenu()
		{
			// Sends menu request 0x09 and expects 8009. With a timeout of 0, Monitor.Wait returns
			// false without blocking, so once the request is acknowledged the call leaves through
			// the empty timeout block and does not wait for 8009.
			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendStartMenuRequestToPos();
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
			});
			
			this.performOperation("showPosMenu", "8009", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, 0, false);
		}
		
		public DllResult dll(String terminalId, BankHost bankHost, String idtrx, String tidflags)
		{
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters();
			bufferedTransactionParameters.transactionId = idtrx;

			// Slot 0 takes this terminal id before the request is sent. Later menu requests and
			// placeholder results use it until the next end-session message refreshes the slots.
			bufferedTerminalIds[0] = terminalId;
			
			Runnable sendRequestBlock = new Runnable(() =>
			{
				logger.debug("CALL: sendPrimoDllRequestToPos");
				
				this.sendPrimoDllRequestToPos(terminalId, bankHost, idtrx, tidflags);
			});
			
			// The POS result is read in base 16 and mapped by remapJalreraMposResult: success
			// becomes PERFORMED, user abort becomes ABORTED_BY_USER, a connection error or lost
			// connection becomes BANK_HOST_COMMUNICATION_ERROR, and anything else becomes DENIED.
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				logger.info("received 8003 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.dllResult = buildDllResult(resultCode, bufferedTransactionParameters);
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.dllResult = buildNullDllResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.dllResult = buildNullDllResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});
			
			// Waits up to 300 s for 8003 after the acknowledge.
			int timeoutSeconds = 300;
			
			this.performOperation("dll", "8003", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);
			

			return this.dllResult;
		}

        /// <summary>
        /// Copies the common transaction fields and the acquirerList string. The receipt is built
        /// with client rows off, so rows marked only as client copies get no client attribute.
        /// </summary>
        DllResult buildDllResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			DllResult result = new DllResult();
			
			buildTransactionResult(result, transactionResultCode, bufferedTransactionParameters);

            result.setAcquirer(operationResponseMessage.getStringFieldValue("acquirerList"));
            buildReceiptFor(result, false);
            
			return result;
		}
		
		/// <summary>
		/// Placeholder for a timeout or busy POS: no response is read, only bufferedPosId, terminal
		/// slot 0, the caller's transaction id and local date and time.
		/// </summary>
		DllResult buildNullDllResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			DllResult result = new DllResult();
			
			buildNullTransactionResult(result, transactionResultCode, bufferedTransactionParameters);
			
			return result;
		}

        /// <summary>
        /// Fills a refund result from operationResponseMessage. technologyType is read in base 16
        /// and split into two independent decisions. Bit 0x0800 picks PAGOBANCOMAT, otherwise
        /// CREDIT. The technology is checked in priority order 0x8000 magnetic stripe, 0x4000
        /// contact chip, 0x2000 contactless, else NONE. For example, 0x4800 gives PAGOBANCOMAT with
        /// CONTACT_CHIP, and 0xA000 gives CREDIT with MAGNETIC_STRIPE.
        /// </summary>
        RefundResult buildRefundResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			RefundResult result = new RefundResult();

			this.buildTransactionResult(result, transactionResultCode, bufferedTransactionParameters);

			if (result.getTransactionResult() == TransactionResultCode.RESULT_TRANSACTION_PERFORMED)
			{
				//keep it for backward compatibility with POS not setting the paymentResult field
				if (operationResponseMessage.getIntegerFieldValue("paymentResult", 10) != 1)
				{
					result.setTransactionResult(TransactionResultCode.RESULT_TRANSACTION_DENIED);
				}
			}

			result.setAmount(operationResponseMessage.getIntegerFieldValue("amount", 10));
			result.setPan(operationResponseMessage.getStringFieldValue("pan"));
			int technologyTypeBitmap = operationResponseMessage.getIntegerFieldValue("technologyType", 16);
			if ((technologyTypeBitmap & 0x0800) != 0)
			{
				result.setCardTypeCode(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
			}
			else
			{
				result.setCardTypeCode(CardTypeCode.CARD_TYPE_CREDIT);
			}

			if ((technologyTypeBitmap & 0x8000) != 0)
			{
				result.setTechnologyTypeCode(TechnologyTypeCode.TECHNOLOGY_TYPE_MAGNETIC_STRIPE);
			}
			else if ((technologyTypeBitmap & 0x4000) != 0)
			{
				result.setTechnologyTypeCode(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
			}
			else if ((technologyTypeBitmap & 0x2000) != 0)
			{
				result.setTechnologyTypeCode(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACTLESS_CHIP);
			}
			else
			{
				result.setTechnologyTypeCode(TechnologyTypeCode.TECHNOLOGY_TYPE_NONE);
			}

			result.setEmvApplicationId(operationResponseMessage.getStringFieldValue("aid"));
			result.setAcquirerId(operationResponseMessage.getStringFieldValue("acquirerId"));
			result.setAcquirerName(operationResponseMessage.getStringFieldValue("acquirerName"));
			// Refunds carry a fixed approval code of "000000"; payment, preauthorization and
			// reversal results read approvalCode from the response.
			result.setApprovalCode("000000");
			result.setMerchantId(operationResponseMessage.getStringFieldValue("merchantId"));
			result.setPosMessage("");
			result.setAddData(operationResponseMessage.getStringFieldValue("addData"));

			String extendedTrxId = operationResponseMessage.getStringFieldValue("extTrxId");
			result.setExtendedTrxId(extendedTrxId);

			// Receipt rows are built with client rows enabled. Extended receipt data is attached
			// only when the response has a receiptDataFields field.
			this.buildReceiptFor(result, true);

			var receiptExtendedData = this.buildReceiptExtendedData();
			if (receiptExtendedData != null)
			{
				result.setReceiptExtendedData(receiptExtendedData);
			} else
				logger.info("buildReceiptExtendedData(operationResponseMessage)  -->  null");

			return result;
		}

		/// <summary>
		/// Placeholder refund after a timeout or busy POS. The amount is the bufferedAmount stored
		/// by refund, and the other card fields are fixed filler values.
		/// </summary>
		RefundResult buildNullRefundResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			RefundResult result = new RefundResult();

			buildNullTransactionResult(result, transactionResultCode, bufferedTransactionParameters);
			
			result.setAmount(this.bufferedAmount);
			result.setPan("************" + "0000");
			result.setCardTypeCode(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
			result.setTechnologyTypeCode(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
			result.setAcquirerId("00000000000");
			result.setAcquirerName("");
			result.setApprovalCode("000000");
			result.setMerchantId("000000000000000");
			result.setPosMessage("");
			
			return result;
		}

        /// <summary>
        /// Same rules as the refund builder: PERFORMED is downgraded to DENIED unless paymentResult
        /// is 1, and card and technology types come from the technologyType bitmap. It adds the
        /// preauthorization optype and code, reads approvalCode from the response, and builds the
        /// receipt with client rows.
        /// </summary>
        PreAuthorizationResult buildPreAuthorizationResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
        {
            PreAuthorizationResult result = new PreAuthorizationResult();

            this.buildTransactionResult(result, transactionResultCode, bufferedTransactionParameters);

            if (result.getTransactionResult() == TransactionResultCode.RESULT_TRANSACTION_PERFORMED)
            {
                //keep it for backward compatibility with POS not setting the paymentResult field
                if (operationResponseMessage.getIntegerFieldValue("paymentResult", 10) != 1)
                {
                    result.setTransactionResult(TransactionResultCode.RESULT_TRANSACTION_DENIED);
                }
            }

            result.setAmount(operationResponseMessage.getIntegerFieldValue("amount", 10));
            result.setPan(operationResponseMessage.getStringFieldValue("pan"));

            result.setOptype(operationResponseMessage.getIntegerFieldValue("optype", 10));
            result.setPreauth_code(operationResponseMessage.getStringFieldValue("preauth_code"));
            result.setAddData(operationResponseMessage.getStringFieldValue("addData"));

            int technologyTypeBitmap = operationResponseMessage.getIntegerFieldValue("technologyType", 16);
            if ((technologyTypeBitmap & 0x0800) != 0)
            {
                result.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
            }
            else
            {
                result.setCardType(CardTypeCode.CARD_TYPE_CREDIT);
            }

            if ((technologyTypeBitmap & 0x8000) != 0)
            {
                result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_MAGNETIC_STRIPE);
            }
            else if ((technologyTypeBitmap & 0x4000) != 0)
            {
                result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
            }
            else if ((technologyTypeBitmap & 0x2000) != 0)
            {
                result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACTLESS_CHIP);
            }
            else
            {
                result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_NONE);
            }

            result.setEmvApplicationId(operationResponseMessage.getStringFieldValue("aid"));
            result.setAcquirerId(operationResponseMessage.getStringFieldValue("acquirerId"));
            result.setAcquirerName(operationResponseMessage.getStringFieldValue("acquirerName"));
            result.setApprovalCode(operationResponseMessage.getStringFieldValue("approvalCode"));
            result.setMerchantId(operationResponseMessage.getStringFieldValue("merchantId"));
            result.setPosMessage("");

            var receiptExtendedData = this.buildReceiptExtendedData();
            if (receiptExtendedData != null)
            {
                result.setReceiptExtendedData(receiptExtendedData);
            }
            else
                logger.info("buildReceiptExtendedData(operationResponseMessage)  -->  null");

            this.buildReceiptFor(result, true);

            return result;
        }

        /// <summary>
        /// Placeholder preauthorization. An optype of -1 and empty code and addData mark that no
        /// response was parsed.
        /// </summary>
        PreAuthorizationResult buildNullPreAuthorizationResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
        {
            PreAuthorizationResult result = new PreAuthorizationResult();

            buildNullTransactionResult(result, transactionResultCode, bufferedTransactionParameters);

            result.setAmount(this.bufferedAmount);
            result.setPan("************" + "0000");
            result.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
            result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
            result.setAcquirerId("00000000000");
            result.setAcquirerName("");
            result.setApprovalCode("000000");
            result.setMerchantId("000000000000000");
            result.setPosMessage("");

            result.setOptype(-1);
            result.setPreauth_code("");
            result.setAddData("");

            return result;
        }

        /// <summary>
        /// Totals fields are read only when the mapped result is PERFORMED. The receipt is built
        /// whatever the result, from receiptNumRows.
        /// </summary>
        TotalsResult buildTotalsSessionResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
        {
            TotalsResult result = new TotalsResult();

            this.buildTransactionResult(result, transactionResultCode, bufferedTransactionParameters);

            if (result.getTransactionResult() == TransactionResultCode.RESULT_TRANSACTION_PERFORMED)
            {
                result.setRemoteTotals(operationResponseMessage.getStringFieldValue("totalsRemote"));
                result.setLocalTotals(operationResponseMessage.getStringFieldValue("totalsLocal"));
                result.setOptype(operationResponseMessage.getIntegerFieldValue("totalsType", 10));
                result.setTotalsResult(operationResponseMessage.getIntegerFieldValue("totalsResult", 10));

                // For optype 3 with totalsResult 0, the remote totals string is copied into the
                // local totals as well.
                if (result.getOptype() == 3 && result.getTotalsResult()==0)
                    result.setLocalTotals(result.getRemoteTotals());

                int num_acq = operationResponseMessage.getIntegerFieldValue("acquirerNumber", 10);
                result.setAcquirerNumber(num_acq);
                result.setGlobalTotalSignAcquirers(operationResponseMessage.getIntegerFieldValue("globalTotalSig", 10));
                result.setGlobalTotalAcquirers(operationResponseMessage.getIntegerFieldValue("globalTotal", 10));
                result.setGlobalSignToNotify(operationResponseMessage.getIntegerFieldValue("globalTotalNotifySig", 10));
                result.setGlobalToNotify(operationResponseMessage.getIntegerFieldValue("globalTotalNotify", 10));
                // Reads per-acquirer entries by index key "0", "1", and so on up to acquirerNumber
                // minus one. For example, acquirerNumber 2 reads entries "0" and "1". Each pass
                // starts a fresh struct, fills it and adds it to the result's list.
                for (int i = 0; i < num_acq; i++)
                {

                    result.initAcquirerStruct();
                    result.setAcquirerIDInStruct(operationResponseMessage.getNameFieldValueFromArray(i.ToString(), "acquirerID"));
                    result.setAcquirerNameInStruct(operationResponseMessage.getNameFieldValueFromArray(i.ToString(), "acquirerName"));
                    result.setCashBackCreditInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "cashBackCreditPayment", 10));
                    result.setcashBackCreditNumberInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "cashBackCreditPaymentNumber", 10));
                    result.setTipCreditInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "tipCreditPayment", 10));
                    result.setTipCreditNumberInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "tipCreditPaymentNumber", 10));
                    result.setPaymentInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "payments", 10));
                    result.setPaymentNumberInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "paymentsNumber", 10));
                    result.setReversalInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "reversal", 10));
                    result.setReversalNumberInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "reversalNumber", 10));
                    result.setRefundInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "refundCredit", 10));
                    result.setRefundNumberInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "refundCreditNumber", 10));
                    result.setToNotifyInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "ToNotifyPayment", 10));
                    result.setToNotifyNumberInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "ToNotifyPaymentNumber", 10));
                    result.setTotalAcquirerInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "TotAcquirerAmount", 10));
                    result.setTotalSignAcquirerInStruct(operationResponseMessage.getIntegerFieldValueFromArray(i.ToString(), "TotAcquirerAmountSign", 10));
                    result.addAcquirerStructInList();
                }

            }
            this.buildReceiptFor(result, true);

            return result;
        }

        /// <summary>
        /// Placeholder totals: an optype of -1 marks that no response was parsed.
        /// </summary>
        TotalsResult buildNullTotalsSessionResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
        {
            TotalsResult result = new TotalsResult();

            this.buildNullTransactionResult(result, transactionResultCode, bufferedTransactionParameters);

            result.setOptype(-1);

            return result;
        }

        /// <summary>
        /// Copies data, action value, format and result straight from the response. The stored
        /// result is the raw base-16 "result" field of the message.
        /// </summary>
        DataAcquisitionResult buildDataAcquisitionResponse(DataAcquisitionResultCode dataAcquisitionResultCode)
        {
            DataAcquisitionResult result = new DataAcquisitionResult();

            result.SetData(operationResponseMessage.getStringFieldValue("data"));
            result.SetActionValue(operationResponseMessage.getIntegerFieldValue("actionValue", 16));
            result.SetResult(operationResponseMessage.getIntegerFieldValue("result", 16));
            result.SetDataAcquisitionFormatCode(operationResponseMessage.getIntegerFieldValue("dataFormat", 10));

            return result;
        }

        /// <summary>
        /// Placeholder data acquisition whose result is the integer value of the given code.
        /// </summary>
        DataAcquisitionResult buildNullDataAcquisitionResponse(DataAcquisitionResultCode dataAcquisitionResultCode)
        {
            DataAcquisitionResult result = new DataAcquisitionResult();
            buildNullDataAcquisitionResult(result, dataAcquisitionResultCode);

            return result;
        }

        void buildNullDataAcquisitionResult(DataAcquisitionResult result, DataAcquisitionResultCode dataAcquisitionResultCode)
        {
           result.SetResult((int)dataAcquisitionResultCode);
        }

        /// <summary>
        /// Copies each card-interaction field from the response and logs it at debug level. Track
        /// data is logged only while noLogCardIntercation is false. An empty iccCardType or
        /// clessCardType is replaced by "0".
        /// </summary>
        CardInteractionResultExt buildCardInteractionResult(CardInteractionResultCode cardInteractionResultCode) {
			logger.debug(">>>  buildCardInteractionResult(CardInteractionResultCode cardInteractionResultCode)");
			CardInteractionResultExt result  = new CardInteractionResultExt();
			
			logger.debug("operationResponseMessage.getStringFieldValue(''commandCode'')  -->  " + operationResponseMessage.getStringFieldValue("commandCode"));
			result.SetCardInteractionCommand(operationResponseMessage.getStringFieldValue("commandCode"));
			
			logger.debug("operationResponseMessage.getIntegerFieldValue(''resultCode'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("resultCode", 10).ToString());
			result.SetResultCode(operationResponseMessage.getIntegerFieldValue("resultCode", 10));
			
			logger.debug("operationResponseMessage.getIntegerFieldValue(''cardPresent'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("cardPresent", 10).ToString());
			result.SetCardPresent(operationResponseMessage.getIntegerFieldValue("cardPresent", 10) == 1);
			
			logger.debug("operationResponseMessage.getIntegerFieldValue(''track1Lenght'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("track1Lenght", 10).ToString());
			result.SetTrack1Lenght(operationResponseMessage.getIntegerFieldValue("track1Lenght", 10));
			
			if(!noLogCardIntercation)
				logger.debug("operationResponseMessage.getStringFieldValue(''track1Data'')  -->  " + operationResponseMessage.getStringFieldValue("track1Data"));
			result.SetTrack1Data(operationResponseMessage.getStringFieldValue("track1Data"));
			
			logger.debug("operationResponseMessage.getIntegerFieldValue(''track2Data'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("track2Data", 10).ToString());
			result.SetTrack2Lenght(operationResponseMessage.getIntegerFieldValue("track2Lenght", 10));
			
			if(!noLogCardIntercation)
				logger.debug("operationResponseMessage.getStringFieldValue(''track2Data'')  -->  " + operationResponseMessage.getStringFieldValue("track2Data"));
			result.SetTrack2Data(operationResponseMessage.getStringFieldValue("track2Data"));
			
			logger.debug("operationResponseMessage.getIntegerFieldValue(''track3Lenght'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("track3Lenght", 10).ToString());
			result.SetTrack3Lenght(operationResponseMessage.getIntegerFieldValue("track3Lenght", 10));
			
			if(!noLogCardIntercation)
				logger.debug("operationResponseMessage.getStringFieldValue(''track3Data'')  -->  " + operationResponseMessage.getStringFieldValue("track3Data"));
			result.SetTrack3Data(operationResponseMessage.getStringFieldValue("track3Data"));
			
			if (operationResponseMessage.getStringFieldValue("iccCardType").Length > 0)
				result.SetIccCardType(operationResponseMessage.getStringFieldValue("iccCardType"));
			else
				result.SetIccCardType("0");
				
			logger.debug("result.GetIccCardType()  -->  " + result.GetIccCardType());
			
			if (operationResponseMessage.getStringFieldValue("clessCardType").Length > 0)
				result.SetClessCardType(operationResponseMessage.getStringFieldValue("clessCardType"));
			else
				result.SetClessCardType("0");
				
			logger.debug("result.GetClessCardType()  -->  " + result.GetClessCardType());
			
			logger.debug("operationResponseMessage.getIntegerFieldValue(''atrLength'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("atrLength", 10).ToString());
			result.SetAtrLength(operationResponseMessage.getIntegerFieldValue("atrLength", 10));
			
			logger.debug("operationResponseMessage.getStringFieldValue(''atr'')  -->  " + operationResponseMessage.getStringFieldValue("atr"));
			result.SetAtr(operationResponseMessage.getStringFieldValue("atr"));
			
			logger.debug("operationResponseMessage.getStringFieldValue(''cancelledCommand'')  -->  " + operationResponseMessage.getStringFieldValue("cancelledCommand"));
			result.SetCancelledCommand(operationResponseMessage.getStringFieldValue("cancelledCommand"));
			
			logger.debug("operationResponseMessage.getStringFieldValue(''response - getStringFieldValue:  '')  -->  " + operationResponseMessage.getStringFieldValue("response"));
			result.SetResponse(operationResponseMessage.getStringFieldValue("response"));
			
			logger.debug("operationResponseMessage.getStringFieldValue(''responseAscii - getStringFieldValue:  '')  -->  " + operationResponseMessage.getStringFieldValue("responseAscii"));
			result.SetResponseAscii(operationResponseMessage.getStringFieldValue("responseAscii"));
			
			return result;
		}

        /// <summary>
        /// Placeholder card interaction whose result code is the integer value of the given code.
        /// </summary>
        CardInteractionResultExt buildNullCardInteractionResult(CardInteractionResultCode cardInteractionResultCode)
		{
			logger.info(">>>  buildNullCardInteractionResult(CardInteractionResultCode cardInteractionResultCode)");
			CardInteractionResultExt result  = new CardInteractionResultExt();

			buildNullCardInteractionResult(result, cardInteractionResultCode);

			return result;
		}

		void buildNullCardInteractionResult(CardInteractionResultExt result, CardInteractionResultCode cardInteractionResultCode)
		{
			logger.info(">>>  buildNullCardInteractionResult(CardInteractionResult result, CardInteractionResultCode cardInteractionResultCode)");
			result.SetResultCode((int)cardInteractionResultCode);
		}
		
		/// <summary>
		/// Common filler for every placeholder result: bufferedPosId, terminal slot 0, the caller's
		/// transaction id, local date and time, stan "000000", an empty action code and no receipt.
		/// </summary>
		void buildNullTransactionResult(TransactionResult result, TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			TransactionDate transactionDate = new TransactionDate();
			
			result.setPosId(bufferedPosId);
			result.setTerminalId(bufferedTerminalIds[0]);
			result.setTransactionId(bufferedTransactionParameters.transactionId);
			result.setTransactionResult(transactionResultCode);
			result.setTransactionDate(transactionDate.getMessageDate());
			result.setTransactionTime(transactionDate.getMessageTime());
			result.setStan("000000");
			result.setActionCode("");
			result.setReceipt(null);
		}
		
        public RebootResult reboot(byte[] mask)
        {
			// The result is a local captured by the response block. A timeout or busy POS
			// therefore returns an empty RebootResult, not null.
			RebootResult rebootResult = new RebootResult();
            logByteArrayInfo(mask, "reboot mask");
            Runnable sendRequestBlock = new Runnable(() =>
            {
                this.sendRebootRequestToPos(mask);
            });

            Runnable responseReceivedBlock = new Runnable(() =>
            {
                int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
                TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
                logger.info("received 801f message with jalreraMposResult=" + jalreraMposResult +
                    " remapped into resultCode=" + resultCode);
                rebootResult = buildRebootResult(resultCode);
            });

            Runnable timeoutBlock = new Runnable(() =>
            {
            });

            Runnable failedLockBlock = new Runnable(() =>
            {
            });

            // 3000 s, ten times the wait used by the payment-type operations.
            int timeoutSeconds = 3000;

            this.performOperation("reboot", "801F", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, true);

            return rebootResult;

        }
        
        /// <summary>
        /// Performs a payment on the POS.
        /// </summary>
        /// <param name="payTechFilter">Technology type filters. When used, cardreader(s) action is restricted to technology type requested.</param>
        public PaymentResult payment(String terminalId, int amount, int cashbackAmount, String idtrx, String payTechFilter, String field47AddData, String field48AddData)
		{
			// Sends payment request 0x05 and waits up to 300 s for 8005. On a timeout or busy POS
			// it returns a placeholder whose amount is this call's amount, because bufferedAmount
			// is set first.
			logger.info("payment(" + terminalId + ", " + amount + ", ...)");

			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters();
			bufferedTransactionParameters.transactionId = idtrx;
			bufferedAmount = amount;
			
			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendPaymentRequestToPos(terminalId, amount, cashbackAmount, idtrx, payTechFilter, field47AddData, field48AddData);
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				logger.info("received 8005 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.paymentResult = buildPaymentResult(resultCode, bufferedTransactionParameters); 
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.paymentResult = buildNullPaymentResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.paymentResult = buildNullPaymentResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});
			
			int timeoutSeconds = 300;

			this.performOperation("pay", "8005", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.paymentResult;
		}

		/// <summary>
		/// Sends message 0x801 with expected type "*". The first response pulsed after the
		/// acknowledge ends the wait, and nothing from it is kept.
		/// </summary>
		public void onCustomizedPaymentStarted(int amount)
		{
			
			bufferedAmount = amount;

			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendOnCustomizedPaymentStartedRequestToPos(amount);
			});

			Runnable responseReceivedBlock = new Runnable(() =>
			{
			});

			Runnable timeoutBlock = new Runnable(() =>
			{
			});

			Runnable failedLockBlock = new Runnable(() =>
			{
			});

			int timeoutSeconds = 300;

			this.performOperation("onCustomizedPaymentStarted", "*", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);
		}

		/// <summary>
		/// Sends message 0x802 carrying the caller's result code; it waits and discards the
		/// response the same way as onCustomizedPaymentStarted.
		/// </summary>
		public void onCustomizedPaymentStopped(int result)
		{

			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendOnCustomizedPaymentStoppedRequestToPos(result);
			});

			Runnable responseReceivedBlock = new Runnable(() =>
			{
			});

			Runnable timeoutBlock = new Runnable(() =>
			{
			});

			Runnable failedLockBlock = new Runnable(() =>
			{
			});

			int timeoutSeconds = 300;

			this.performOperation("onCustomizedPaymentStopped", "*", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);
		}

		/// <summary>
		/// Placeholder payment: the amount from bufferedAmount, a masked filler PAN and fixed
		/// filler card fields.
		/// </summary>
		PaymentResult buildNullPaymentResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			PaymentResult paymentResult = new PaymentResult();
			
			buildNullTransactionResult(paymentResult, transactionResultCode, bufferedTransactionParameters); 
			
			paymentResult.setAmount(this.bufferedAmount);
			paymentResult.setPan("************" + "0000");
			paymentResult.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
			paymentResult.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
			paymentResult.setAcquirerId("00000000000");
			paymentResult.setAcquirerName("");
			paymentResult.setApprovalCode("000000");
			paymentResult.setMerchantId("000000000000000");
			paymentResult.setPosMessage("");
			
			
			return paymentResult;
		}

        /// <summary>
        /// Sends reversal 0x07 in mode "1" with the original transaction's details and waits up to
        /// 300 s for 8007. reversePayment sends the same message type in mode "0" with only the ids
        /// and additional data.
        /// </summary>
        public ReversalResult reverseReactivePayment(String terminalId, String paymentIdTrx, String idtrx, String AIIC, String amount, String autCode, String cardPAN
         , String date, String preAuthCode, String stan, String time, String field47, String field48)
        {
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters();
			bufferedTransactionParameters.transactionId = idtrx;
			
			Runnable sendRequestBlock = new Runnable(() =>
			{
                this.sendReverseReactiveRequestToPos(terminalId, paymentIdTrx, idtrx, AIIC, amount, autCode, cardPAN, date, preAuthCode, stan, time, field47, field48);
            });
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				logger.info("received 8007 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.reversalResult = buildReversalResult(resultCode, bufferedTransactionParameters);
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.reversalResult = buildNullReversalResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.reversalResult = buildNullReversalResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});
			
			int timeoutSeconds = 300;
			
			this.performOperation("reverse", "8007", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.reversalResult;
		}
		
		public ReversalResult reversePayment(String terminalId, String paymentIdTrx, String idtrx, String field47, String field48)
		{
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters();
			bufferedTransactionParameters.transactionId = idtrx;
			
			Runnable sendRequestBlock = new Runnable(() =>
			{
                this.sendReverseRequestToPos(terminalId, paymentIdTrx, idtrx, field47, field48);
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				logger.info("received 8007 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.reversalResult = buildReversalResult(resultCode, bufferedTransactionParameters);
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.reversalResult = buildNullReversalResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.reversalResult = buildNullReversalResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});
			
			int timeoutSeconds = 300;
			
			this.performOperation("reverse", "8007", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.reversalResult;
		}
		
		/// <summary>
		/// Reversals do not set bufferedAmount, so this placeholder's amount is the one from the
		/// last payment, refund, preauthorization or customized-payment start.
		/// </summary>
		ReversalResult buildNullReversalResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters) 
		{
			ReversalResult reversalResult = new ReversalResult();
			
			buildNullTransactionResult(reversalResult, transactionResultCode, bufferedTransactionParameters); 
			
			reversalResult.setAmount(this.bufferedAmount);
			reversalResult.setPan("************" + "0000");
			reversalResult.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
			reversalResult.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
			reversalResult.setAcquirerId("00000000000");
			reversalResult.setAcquirerName("");
			reversalResult.setMerchantId("000000000000000");
			reversalResult.setApprovalCode("000000");
			reversalResult.setAddData("");
			
			return reversalResult;
		}
		
		/// <summary>
		/// Same PERFORMED-to-DENIED rule and card-type and technology decoding as the payment
		/// builder. addData is the concatenation of field48Data, field62AddData and addData, in
		/// that order.
		/// </summary>
		ReversalResult buildReversalResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			ReversalResult result = new ReversalResult();
			
			buildTransactionResult(result, transactionResultCode, bufferedTransactionParameters);
			
			if (result.getTransactionResult() == TransactionResultCode.RESULT_TRANSACTION_PERFORMED)
			{
				//keep it for backward compatibility with POS not setting the reversalResult field
				if (operationResponseMessage.getIntegerFieldValue("paymentResult", 10) != 1)
				{
					result.setTransactionResult(TransactionResultCode.RESULT_TRANSACTION_DENIED);
				}
			}

			result.setAmount(operationResponseMessage.getIntegerFieldValue("amount", 10));
			result.setPan(operationResponseMessage.getStringFieldValue("pan"));
			int technologyTypeBitmap = operationResponseMessage.getIntegerFieldValue("technologyType", 16);
			if((technologyTypeBitmap & 0x0800) != 0) {
				result.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
			} else {
				result.setCardType(CardTypeCode.CARD_TYPE_CREDIT);
			}
			
			if((technologyTypeBitmap & 0x8000) != 0) {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_MAGNETIC_STRIPE);
			} else if((technologyTypeBitmap & 0x4000) != 0) {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
			} else if((technologyTypeBitmap & 0x2000) != 0) {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACTLESS_CHIP);
			} else {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_NONE);
			}
			
			result.setAcquirerId(operationResponseMessage.getStringFieldValue("acquirerId"));
			result.setAcquirerName(operationResponseMessage.getStringFieldValue("acquirerName"));
			result.setMerchantId(operationResponseMessage.getStringFieldValue("merchantId"));
			result.setApprovalCode(operationResponseMessage.getStringFieldValue("approvalCode"));
			result.setAddData(operationResponseMessage.getStringFieldValue("field48Data") + operationResponseMessage.getStringFieldValue("field62AddData") + operationResponseMessage.getStringFieldValue("addData"));
			

			var receiptExtendedData = this.buildReceiptExtendedData();
			if (receiptExtendedData != null)
			{
				result.setReceiptExtendedData(receiptExtendedData);
			} else
				logger.info("buildReceiptExtendedData(operationResponseMessage)  -->  null");

			this.buildReceiptFor(result, true);
			
			return result;
		}

		public PosSoftwareUpdateResult posSoftwareUpdate(String updateKitFilename, String msgToShow, uint updateOpt, TmsHost tmsHost)
		{
			logger.info("Local Sw Update option: " + updateOpt);			// debug1
			// updateOpt is a bitmask. When bits 0x70000000 are all clear the update is local and
			// the kit file is opened here; otherwise one of 0x40000000 (PDM), 0x20000000 or
			// 0x10000000 (TMS) selects a remote update with no local file. Bit 0x80000000 marks
			// asynchronous. For example, 0x80000000 is a local asynchronous update, and 0x20000000
			// is a remote synchronous one.
			if ((updateOpt & 0x70000000u) == 0) {
				//Local Sw Update
				if((updateOpt & 0x80000000u) == 0) {
					//Local Sync Sw Update
					logger.info("Local Sync Sw Update");					// debug1
				} else {
					//Local Async Sw Update
					logger.info("Local Async Sw Update");					// debug1
				}
				try
				{
					updateKitFileLength = updateKitFilename.Length;
					logger.info("updateKitFileLength  ==  " + updateKitFileLength);
					updateKitFileInputStream = File.Open(updateKitFilename, FileMode.Open, FileAccess.Read);
					FileInfo fileInfo = new FileInfo(updateKitFilename);
					swUpdateInfo.setFilesize((int)fileInfo.Length);
				}
				catch (Exception e)
				{
					// If the kit cannot be opened, this returns FAILED before any message is sent
					// or any state is changed.
					logger.error("posSoftwareUpdate: update kit file open erro: " + e);
					return buildPosSoftwareUpdateResult(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED);
				}
			} else {
				if((updateOpt & 0x40000000u) != 0) {
					logger.info("Remote Sw Update via PDM");
				} else if((updateOpt & 0x20000000u) != 0) {
					logger.info("Remote Sw Update via TMS with external device connection");
				} else if((updateOpt & 0x10000000u) != 0) {
					logger.info("Remote Sw Update via TMS with wifi POS connection");
				}
			}
			
			// Only a synchronous update claims OPERATION_IN_PROGRESS, and it does so without
			// checking the current state.
			if((updateOpt & 0x80000000u) == 0) {
				//synchronous update set buffer status
				setBufferedPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS, null);
			}
			
			// posSoftwareUpdateLock is held from the request until the wait. Monitor.Wait releases
			// it, which lets endPosSoftwareUpdate, called from the receive thread, record the
			// outcome and pulse.
			lock(posSoftwareUpdateLock) {
				posSoftwareUpdateRunning = true;
				// Starts as FAILED, so an update ended by a dropped link or a negative response
				// reports failure.
				posSoftwareUpdateResultCode = PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED;
				lastUpdateKitFileDataBlock = 0;
				
				// A remote update names no local kit (the TMS request passes ""): its size is 0.
				updateKitFileLength = File.Exists(updateKitFilename) ? new FileInfo(updateKitFilename).Length : 0;
				
				// endPosSoftwareUpdate sets timeoutswupdate to 0 before pulsing, which is the
				// only way out of the loop below. Without that call the loop waits in 60 s slices
				// indefinitely. It is set before the request, so an early answer is not lost.
				Utility.timeoutswupdate = 60000;
				
				// CALL THE COMMAND TO ENABLE THE POS TO DOWNLOAD THE FILE
				lock(messageToSendLock)
				{
					// Sends prepare message 0x13. The 8013 handler continues the flow: for a local
					// update, blocks go out as 0x14 and each 8014 asks for the next one; after the
					// last block, 0x15 starts the install, and its 8015 ends the wait through
					// endPosSoftwareUpdate.
					sendPrepareSoftwareUpdateRequestToPos(updateKitFileLength, msgToShow, updateOpt, tmsHost);
				}
				
				try {
					
					do{
						Monitor.Wait(posSoftwareUpdateLock, Utility.timeoutswupdate);
						logger.info("waiting for posSoftwareUpdateCondition exit");
					}while( Utility.timeoutswupdate > 0);
					

				} catch (Exception e) {
					logger.error(e.Message);
					return buildPosSoftwareUpdateResult(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED);
				} finally{
					// The running flag is cleared on every way out, so a late endPosSoftwareUpdate
					// no longer overwrites the result code.
					posSoftwareUpdateRunning = false;
					// A failed update leaves the kit open; the next update opens it anew.
					updateKitFileInputStream?.Dispose();
				}
			}
			// The offset is reset only when the wait ends normally; the exception path returns
			// before reaching this.
			storageOffset = 0;
			return buildPosSoftwareUpdateResult(posSoftwareUpdateResultCode);
		}

		/// <summary>
		/// Opens the kit and records its length. On failure the stream is null, and
		/// sendNextUpdateKitFileDataBlock then returns without sending.
		/// </summary>
		private void getUpdateKitFileInputStream(String updateKitFilename)
		{
			try
			{
				updateKitFileInputStream = File.Open(updateKitFilename, FileMode.Open, FileAccess.Read);
				logger.info("opened " + updateKitFileInputStream.Name);

				updateKitFileLength = updateKitFileInputStream.Length;
			}
			catch (Exception e)
			{
				logger.error("posSoftwareUpdate: update kit file open error: " + e.Message);
				updateKitFileInputStream = null;
			}
			
		}

		PosSoftwareUpdateResult buildPosSoftwareUpdateResult(PosSoftwareUpdateResultCode posSoftwareUpdateResultCode)
		{
			PosSoftwareUpdateResult result = new PosSoftwareUpdateResult();
			result.setResult(posSoftwareUpdateResultCode);
			return result;
		}

		/// <summary>
		/// Close-session placeholder: remote totals "000000" and no local totals or receipt.
		/// </summary>
		CloseSessionResult buildNullCloseSessionResult(TransactionResultCode transactionResultCode, CloseSessionResultCode closeSessionResultCode)
		{
			CloseSessionResult closeSessionResult = new CloseSessionResult();
			
			closeSessionResult.setTransactionResult(transactionResultCode);
			closeSessionResult.setResult(closeSessionResultCode);
			closeSessionResult.setRemoteTotals("000000");
			
			return closeSessionResult;
		}

		/// <summary>
		/// Unlike the transaction builders, this sets no POS id, terminal id, date or stan; it
		/// carries the two totals strings, both result codes and the receipt with client rows.
		/// </summary>
		CloseSessionResult buildCloseSessionResult(TransactionResultCode transactionResultCode, CloseSessionResultCode closeSessionResultCode)
		{
			CloseSessionResult closeSessionResult = new CloseSessionResult();
			
			closeSessionResult.setTransactionResult(transactionResultCode);
			closeSessionResult.setLocalTotals(operationResponseMessage.getStringFieldValue("totalsLocal"));
			closeSessionResult.setRemoteTotals(operationResponseMessage.getStringFieldValue("totalsRemote"));
			closeSessionResult.setResult(closeSessionResultCode);
			
			this.buildReceiptFor(closeSessionResult, true);
			return closeSessionResult;
		}

        public CloseSessionResult closeSession(String terminalId)
		{
			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendCloseSessionRequestToPos(terminalId);
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				// Both fields are parsed in base 16. The closure outcome maps 0, 1, 3 and 4 to
				// distinct codes; any other value, 2 for example, becomes
				// CLOSE_SESSION_RESULT_FAILED.
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				int posClosureResult = operationResponseMessage.getIntegerFieldValue("totalsResult", 16); 
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				CloseSessionResultCode closeResultCode = remapClosureResult(posClosureResult);
				logger.info("received 8004 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.closeSessionResult = buildCloseSessionResult(resultCode, closeResultCode);
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.closeSessionResult = buildNullCloseSessionResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, CloseSessionResultCode.CLOSE_SESSION_RESULT_FAILED);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.closeSessionResult = buildNullCloseSessionResult(TransactionResultCode.RESULT_POS_BUSY, CloseSessionResultCode.CLOSE_SESSION_RESULT_FAILED);
			});
			
			int timeoutSeconds = 300;
			
			this.performOperation("closeSession", "8004", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.closeSessionResult;
		}

		#endregion METHODS
		//////////////////////////////////////////
		
		//////////////////////////////////////////
		#region SEND MESSAGES
		//////////////////////////////////////////

		public void sendCloseSessionRequestToPos(String terminalId)
		{
			// Public, but it does not take messageToSendLock itself. Calls made through
			// performOperation are already under that lock in sendMessageAndWaitForAcknowledge.
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x04);
			
			this.messageToSend.addStringFieldValue("userId", this.userID);
			this.messageToSend.addStringFieldValue("terminalId", terminalId);
			
			this.sendMessageToPos();
		}

        public void sendStartMenuRequestToPos()
        {
			this.messageToSend = new JalreraMessage();
			// The menu identifier is fixed at "3", and the terminal comes from slot 0.
			this.addHeaderDataToMessageToSend(0x09);
			
			this.messageToSend.addStringFieldValue("userId", this.userID);
			this.messageToSend.addStringFieldValue("terminalId", this.bufferedTerminalIds[0]);
			this.messageToSend.addStringFieldValue("menuIdentifier", "3");
			
			this.sendMessageToPos();
        }


        private void sendRebootRequestToPos(byte[] mask)
        {
            this.messageToSend = new JalreraMessage();
            // The mask goes into a binary field through CLBuffer.appendDataBlock with a length
            // argument of 4, and it is logged in hex unless card logging is suppressed.
            this.addHeaderDataToMessageToSend(0x1F);
            CLBuffer maskBuffer = new CLBuffer();
            maskBuffer.appendDataBlock(mask, 4);
						
			this.messageToSend.addStringFieldValue("userId", this.userID);
			this.messageToSend.addBinaryFieldValue("mask", maskBuffer);
			logByteArray(mask, "Reboot Mask");
			this.sendMessageToPos();
        }

        private void sendPaymentRequestToPos(String terminalID, int amount, int cashbackAmount, String idtrx, String payTechFilter, String field47AddData, String field48AddData)
		{
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x05);
			
			this.messageToSend.addStringFieldValue("terminalId", terminalID);
			this.messageToSend.addStringFieldValue("userId", this.userID);
			this.messageToSend.addStringFieldValue("transactionId", idtrx);
			// technologyBitmap is sent only when a filter string is given; a null filter leaves
			// the field out of the message.
			if (payTechFilter != null)
			{
				this.messageToSend.addStringFieldValue("technologyBitmap", payTechFilter);
			}
			this.messageToSend.addIntegerFieldValue("amount", amount, 10);
			this.messageToSend.addIntegerFieldValue("cashbackAmount", cashbackAmount, 10);
			this.messageToSend.addStringFieldValue("currency", "978");
			this.messageToSend.addStringFieldValue("field47AddData", field47AddData);
			this.messageToSend.addStringFieldValue("field48AddData", field48AddData);
			this.sendMessageToPos();
		}

		private void sendOnCustomizedPaymentStartedRequestToPos(int amount)
		{
			this.messageToSend = new JalreraMessage();
			// The customized-payment messages use types 0x801 and 0x802, outside the small request
			// numbers used by the other operations.
			this.addHeaderDataToMessageToSend(0x801);

			this.messageToSend.addStringFieldValue("userId", this.userID);
			this.messageToSend.addIntegerFieldValue("amount", amount, 10);
			this.messageToSend.addStringFieldValue("currency", "978");
			
			this.sendMessageToPos();
		}

		private void sendOnCustomizedPaymentStoppedRequestToPos(int result)
		{
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x802);

			this.messageToSend.addStringFieldValue("userId", this.userID);
			this.messageToSend.addIntegerFieldValue("result", result, 10);
			
			this.sendMessageToPos();
		}

		private void sendReverseReactiveRequestToPos(String terminalId, string paymentIdTrx, String idtrx, string AIIC, string amount, string autCode, string cardPAN, string date, string preAuthCode, string stan, string time, string field47, string field48)
        {
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x07);
			
			this.messageToSend.addStringFieldValue("userId", this.userID);
			
			this.messageToSend.addStringFieldValue("terminalId", terminalId);
			this.messageToSend.addStringFieldValue("transactionId", idtrx);
            this.messageToSend.addStringFieldValue("mode", "1");
            this.messageToSend.addStringFieldValue("AIIC", AIIC);
            this.messageToSend.addStringFieldValue("amount", amount);
            this.messageToSend.addStringFieldValue("autCode", autCode);
            this.messageToSend.addStringFieldValue("cardPAN", cardPAN);
            this.messageToSend.addStringFieldValue("date", date);
            this.messageToSend.addStringFieldValue("preAuthCode", preAuthCode);
            this.messageToSend.addStringFieldValue("stan", stan);
            this.messageToSend.addStringFieldValue("time", time);
            this.messageToSend.addStringFieldValue("field47", field47);
            this.messageToSend.addStringFieldValue("field48", field48);

            logger.info("userId = " + this.userID);
            logger.info("terminalId = " + terminalId);
            logger.info("transactionId = " + idtrx);
            logger.info("mode = 1");
            logger.info("AIIC = " + AIIC);
            logger.info("amount = " + amount);
            logger.info("autCode = " + autCode);
            // The PAN is masked in the log. All but the last four characters become '*', so a
            // 16-digit PAN logs as twelve asterisks and its last four digits. A PAN of four
            // characters or fewer, or null, is logged unchanged.
            logger.info("cardPAN = " + (cardPAN != null && cardPAN.Length > 4 ? new string('*', cardPAN.Length - 4) + cardPAN.Substring(cardPAN.Length - 4) : cardPAN));
            logger.info("date = " + date);
            logger.info("preAuthCode = " + preAuthCode);
            logger.info("stan = " + stan);
            logger.info("time = " + time);

            this.sendMessageToPos();
		}


		private void sendReverseRequestToPos(String terminalId, string paymentIdTrx, String idtrx, string field47, string field48)
		{
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x07);
			
			this.messageToSend.addStringFieldValue("userId", this.userID);
			
			this.messageToSend.addStringFieldValue("terminalId", terminalId);
            this.messageToSend.addStringFieldValue("transactionId", idtrx);
			// Mode "0" sends only the terminal, the transaction id and the two additional data
			// fields, with none of the original transaction details that the mode-"1" request
			// carries.
			this.messageToSend.addStringFieldValue("mode", "0");
			this.messageToSend.addStringFieldValue("field47", field47);
			this.messageToSend.addStringFieldValue("field48", field48);
			
			this.sendMessageToPos();
		}

		private void sendPrepareSoftwareUpdateRequestToPos(long updateFileSize, string msgToShow, uint updateOptions, TmsHost tmsHost)
		{
			logger.debug("Access Method Log:  sendPrepareSoftwareUpdateRequestToPos( " + updateFileSize + ", {" + msgToShow + "}, " + updateOptions + "}, tmsHost )");
			this.messageToSend = new JalreraMessage();
			// The options are kept so that the 8013 handler can choose between a remote start and
			// a local download.
			swUpdateOptions = updateOptions;
			addHeaderDataToMessageToSend(0x13);
			
			this.messageToSend.addStringFieldValue("userId", userID);
			this.messageToSend.addStringFieldValue("msgToShow", msgToShow);
			
			// A uint with bit 31 set becomes negative when cast to int in the default unchecked
			// context. For example, 0x80000000 is passed as -2147483648.
			this.messageToSend.addIntegerFieldValue("updateOptions", (int)updateOptions, 10);
			logger.debug("updateOptions  ==  " + updateOptions);
			
			// TMS host fields are added only for bits 0x20000000 or 0x10000000. Every other
			// option, the PDM bit 0x40000000 included, sends updateFileSize instead, and that size
			// is 0 when no local kit exists.
			if((updateOptions & 0x30000000u) != 0) {
				//Remote Sw Update via TMS
				logger.debug("Remote TMS Sw Update requested");

				this.messageToSend.addStringFieldValue("tmsIpAddress", tmsHost.getTmsIpAddress());
				this.messageToSend.addIntegerFieldValue("tmsIpPort", tmsHost.getTmsIpPort(), 10);
				int tmsConnectionOption = tmsHost.getTmsConnOpt();
				logger.debug("tmsConnOpt  ==  " + tmsConnectionOption);

				this.messageToSend.addIntegerFieldValue("tmsConnOpt", tmsConnectionOption, 10);
				
				// Bit 0x4000 of the TMS connection options adds the TLS certificate id and takes
				// precedence over bit 0x8000, which adds nothing.
				if((tmsConnectionOption & 0x4000) != 0) {
					logger.debug("Remote TMS Sw Update on TCP/IP + SSL protocol");
					this.messageToSend.addIntegerFieldValue("tmsTlsCert", tmsHost.getTmsTlsCert(), 10);
				} else if((tmsConnectionOption & 0x8000) != 0) {
					logger.debug("Remote TMS Sw Update on TCP/IP protocol");
				} else {
					logger.debug("tmsConnOpt value on UNDEFINED value [" + tmsConnectionOption + "]");
				}

			} else {
				logger.debug("Remote TMS Sw Update NOT requested");
				// add tag length
				this.messageToSend.addIntegerFieldValue("updateFileSize", (int)updateFileSize, 10);
			}
			
			this.sendMessageToPos();
		}

		private void sendGetLastResultRequestToPos()
		{
			this.messageToSend = new JalreraMessage();
			// The last-result request carries only the header, with no userId.
			this.addHeaderDataToMessageToSend(0x08);
			this.sendMessageToPos();
		}

		private void sendPrimoDllRequestToPos(String terminalId, BankHost bankHost, String idtrx, String tidFlags)
		{
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x03);
			this.messageToSend.addStringFieldValue("userId", this.userID);
			
			this.messageToSend.addStringFieldValue("gtId", bankHost.getGtId());
			int gtIndex = bankHost.getGtIndex();
			logger.info("bankHost.getGtIndex()  -->  " + gtIndex);
			// The POS numbers slots from 1, so the bank host's 0-based index is sent plus one;
			// index 0 goes out as 1.
			this.messageToSend.addIntegerFieldValue("gtIndex", gtIndex + 1, 10);
			this.messageToSend.addStringFieldValue("terminalId", terminalId);

			this.messageToSend.addStringFieldValue("hostIpAddress", bankHost.getIpAddress());
			this.messageToSend.addIntegerFieldValue("hostIpPort", bankHost.getTcpPort(), 10);
			logger.info("TID[" + terminalId + "] HOST [" + bankHost.getIpAddress() + "] Port [" + bankHost.getTcpPort() + "]");

			int tcId = bankHost.getTlsCertificateId();
			logger.info("bankHost.getTlsCertificateId()  -->  " + tcId);
			// A negative certificate id leaves the tlsCertificateId field out of the message.
			if(bankHost.getTlsCertificateId() >= 0) {
				this.messageToSend.addIntegerFieldValue("tlsCertificateId", bankHost.getTlsCertificateId(), 10);
			}
			
			// personalizationId is sent only when it is exactly three characters long.
			if(bankHost.getPersonalizationId() != null && bankHost.getPersonalizationId().Length == 3) {
				this.messageToSend.addStringFieldValue("personalizationId", bankHost.getPersonalizationId());
			}

			// The IP_HEADER and NONE transport protocols each pick their own value; any other
			// protocol keeps the default.
			String parametriRete = "00000000";
			if(bankHost.getTransportProtocol() == HostTransportProtocol.HOST_TRANSPORT_PROTOCOL_IP_HEADER) {
				parametriRete = "00000100";
			} else if(bankHost.getTransportProtocol() == HostTransportProtocol.HOST_TRANSPORT_PROTOCOL_NONE) {
				parametriRete = "00000200";
			}
			this.messageToSend.addStringFieldValue("parametriRete", parametriRete);
			
			// Only an SSL connection type changes this value.
			String tipoConnessione = "050509";
			if(bankHost.getConnectionType() == HostConnectionType.HOST_CONNECTION_TYPE_SSL) {
				tipoConnessione = "050609";
			}
			this.messageToSend.addStringFieldValue("tipoConnessione", tipoConnessione);
			
			this.messageToSend.addStringFieldValue("flagsTid", tidFlags);
			
			String apnName = "";
			
			this.messageToSend.addStringFieldValue("apnName", apnName);
			
			String dllType = "01";
			this.messageToSend.addStringFieldValue("dllType", dllType);
			
			//at enrolment time this bit must be set
			String bitmapPersonalizzazione2 = "00000600"; //SB32531_SB31693
			logger.debug("bankHost.isIgnoreConnectionParameters()  -->  " + bankHost.isIgnoreConnectionParameters());
			// isIgnoreConnectionParameters replaces the enrolment bitmap with a different fixed
			// value.
			if(bankHost.isIgnoreConnectionParameters())
				bitmapPersonalizzazione2 = "00000211";
			this.messageToSend.addStringFieldValue("bitmapPersonalizzazione2", bitmapPersonalizzazione2);

			this.sendMessageToPos();
			
		}

		/// <summary>
		/// Sends 0x01 and waits 5 s for 8001. authenticationCompleted becomes true only in the
		/// response block, so a timeout, a missing acknowledge or a busy POS returns false.
		/// </summary>
		private bool authentication()
		{
			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendAuthenticationRequestToPos();
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				this.authenticationCompleted = true;
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
			});
			
			int timeoutSeconds = 5;

			this.authenticationCompleted = false;
			
			this.performOperation("authentication", "8001", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, true);

			return this.authenticationCompleted;
		}
		
		private TransactionResultCode remapJalreraMposResult(int jalreraMposResult)
		{
			TransactionResultCode resultCode;

			// For example, a connection-lost code gives BANK_HOST_COMMUNICATION_ERROR, and any
			// code not listed gives DENIED.
			switch (jalreraMposResult)
			{
				case JalreraMposResult.MPOS_OPERATION_SUCCESS:
					resultCode = TransactionResultCode.RESULT_TRANSACTION_PERFORMED;
					break;

				case JalreraMposResult.MPOS_ABORTED_BY_USER:
					resultCode = TransactionResultCode.RESULT_ABORTED_BY_USER;
					break;

				case JalreraMposResult.MPOS_CONNECTION_ERROR:
				case JalreraMposResult.MPOS_CONNECTION_LOST:
					resultCode = TransactionResultCode.RESULT_BANK_HOST_COMMUNICATION_ERROR;
					break;

				default:
					resultCode = TransactionResultCode.RESULT_TRANSACTION_DENIED;
					break;
			}

			return resultCode;
		}
		
		private CloseSessionResultCode remapClosureResult(int jalreraMposClosureResult)
		{
			CloseSessionResultCode closeSessionResultCode;

			switch (jalreraMposClosureResult)
			{
				case 0:
					closeSessionResultCode = CloseSessionResultCode.CLOSE_SESSION_RESULT_SUCCESS_CONGRUENT_TOTALS;
					break;

				case 1:
					closeSessionResultCode = CloseSessionResultCode.CLOSE_SESSION_RESULT_SUCCESS_NOT_CONGRUENT_TOTALS;
					break;

				case 3:
					closeSessionResultCode = CloseSessionResultCode.CLOSE_SESSION_RESULT_NOT_OPERATIVE_TERMINALID;
					break;

				case 4:
					closeSessionResultCode = CloseSessionResultCode.CLOSE_SESSION_RESULT_UNKNOWN_TERMINALID;
					break;

				default:
					closeSessionResultCode = CloseSessionResultCode.CLOSE_SESSION_RESULT_FAILED;
					break;
			}

			return closeSessionResultCode;
		}

		private void sendAuthenticationRequestToPos()
		{
			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x01);
			this.messageToSend.addStringFieldValue("userId", this.userID);
			
			this.sendMessageToPos();
		}
		
		/// <summary>
		/// Every outgoing message takes the next counter value, written in hex. The counter and
		/// messageToSend are shared: see messageToSendLock.
		/// </summary>
		private void addHeaderDataToMessageToSend(int messageType)
		{
			messageToSend.addIntegerFieldValue("messageType", messageType, 16);
			// Post-increment: the first message after init carries counter 0, and acknowledges and
			// retries use up counters as well.
			messageToSend.addIntegerFieldValue("messageCounter", messageCounter++, 16);
			messageToSend.addStringFieldValue("mobileDeviceId", "00000000000000000000000000000000");
			messageToSend.addStringFieldValue("dongleSerialNumber", "00000000");
		}
		
		/// <summary>
		/// Runs on the receive thread. It takes messageToSendLock so that this acknowledge and a
		/// request being built on another thread never share messageToSend.
		/// </summary>
		private void sendAckToPos()
		{
			lock(messageToSendLock)
			{
				messageToSend = new JalreraMessage();
				addHeaderDataToMessageToSend(0x06);
				sendMessageToPos();
			}
		}
		
		private void sendMessageToPos()
		{
			// The whole message is serialized by the builder and written to the Bluetooth stream
			// in one send.
			byte[] messageByteArray = jalreraMessageBuilder.build(messageToSend);
			sendRawMessageToPos(messageByteArray);
		}
		
		private void sendRawMessageToPos(byte[] rawMessageByteArray)
		{
			// The raw bytes are dumped to the debug log before sending, unless card logging is
			// suppressed.
			logByteArray(rawMessageByteArray, "message to pos");
			bluetooth.send(rawMessageByteArray);
		}
		
		/// <summary>
		/// Runs one request/response exchange in a fixed order. It claims the busy state, waits for
		/// any background update block to finish, then, holding operationCompletedLock, sends with
		/// acknowledge and waits for a message of the expected type. Exactly one of the four blocks
		/// runs for each outcome: failedLockBlock, timeoutBlock (no acknowledge, timeout or dropped
		/// link) or responseReceivedBlock. The OPERATION_IN_PROGRESS state it claims is not
		/// released here; the next type-17 end-session message recomputes it.
		/// </summary>
		private void performOperation(String operationName, String expectedMessageType,
		                              Runnable sendRequestBlock, Runnable responseReceivedBlock,
		                              Runnable timeoutBlock, Runnable failedLockBlock, 
		                              int timeout, bool waitForRequestAcknowledge)
		{
			waitForRequestAcknowledge = true; // SB32531_SB31693 a causa di diverse tutte le transazioni vanno in acknowledge
			// Cleared per call, so a drop during an earlier operation does not end this one.
			bluetoothConnectionDroppedDuringOperation = false;
			
			// While DISCONNECTED, as during authentication inside open, no claim is made and the
			// request is sent anyway. Otherwise the claim succeeds only from OPERATIVE,
			// TO_CONFIGURE or TO_RECOVER; for example, a state already OPERATION_IN_PROGRESS leads
			// to failedLockBlock.
			if(getBufferedPosStatusCode() != PosStatusCode.POS_STATUS_DISCONNECTED) {
				//check if the POS is in an operational status and lock it in POS_STATUS_OPERATION_IN_PROGRESS status
				if(!setBufferedPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS,
				                             new PosStatusCode[] {PosStatusCode.POS_STATUS_OPERATIVE,
				                             	PosStatusCode.POS_STATUS_TO_CONFIGURE,
				                             	PosStatusCode.POS_STATUS_TO_RECOVER})) {
					logger.error("failed to set bufferedPosStatusCode starting " + operationName + " operation (automatic operation in progress?)");
					failedLockBlock.run();
					
					return;
				}
			}
			
			logger.info("CALL: utility wait - swUpdateBgRunning = FALSE");
			// Holding Utility.op_lock, this polls every 45 ms until the background kit-block
			// sender has finished, then sets swPerformRunning, which makes that sender wait in
			// turn. Once set here, swPerformRunning is cleared only by the type-17 handler.
			lock(Utility.op_lock)
			{
				while(Utility.get_swUpdateBgRunning())
				{
					Thread.Sleep(45);
				}
				logger.info("CALL: utility - swPerformRunning = TRUE");
				Utility.set_swPerformRunning(true);
			}
			// operationCompletedLock is held from sending until Monitor.Wait, so a response that
			// the receive thread stores and pulses cannot arrive before this thread waits.
			lock(operationCompletedLock)
			{
				operationInProgress = true;
				
				bool sendOperation = true;
				if(waitForRequestAcknowledge) {
					logger.info("sending " + operationName + " request message waiting for acknowledge");
					sendOperation = sendMessageAndWaitForAcknowledge(operationName, sendRequestBlock);
				} else {
					logger.info("sending " + operationName + " request message without waiting for acknowledge");
					if(sendRequestBlock != null) {
						sendRequestBlock.run();
					}
				}
			
				//wait response
				if(!sendOperation) {
					logger.error("message not confirmed; doesn't wait for message: " + expectedMessageType);

					timeoutBlock.run();
					
					operationInProgress = false;
					return;
				}
				
				for(;;) {
					logger.debug("waiting for " + expectedMessageType + " message...");
					bool conditionTrue;
					try {
						// The timeout is in seconds; for example, 300 means a wait of 300000 ms.
						// Each pass restarts the full wait, so a pulsed message of the wrong type
						// lengthens the total time.
						conditionTrue = Monitor.Wait(operationCompletedLock, timeout * 1000);
					}
					catch (Exception e) {
						logger.error("error waiting " + expectedMessageType + " message... " + e.Message);
						conditionTrue = false;
					}
					if(!conditionTrue) {
						logger.error("timeout waiting message " + expectedMessageType);

						timeoutBlock.run();
						
						operationInProgress = false;
						return;
					}
					
					// A pulse from onBluetoothConnectionDropped also ends the wait; this flag
					// tells it apart from a response.
					if(bluetoothConnectionDroppedDuringOperation) {
						logger.error("bluetooth connection dropped while waiting message " + expectedMessageType);
						
						timeoutBlock.run();
						
						operationInProgress = false;
						return;
					}
					
					string receivedMessageType = operationResponseMessage.getStringFieldValue("messageType");
					
					// "*" accepts whatever response was pulsed. Otherwise the type must match
					// exactly, and a mismatch is logged and the wait resumes.
					if(receivedMessageType.Equals(expectedMessageType) || expectedMessageType.Equals("*")) {
						logger.info("received message " + receivedMessageType + " as expected");

						responseReceivedBlock.run();
						
						operationInProgress = false;
						return;
					}
					
					logger.error("received " + receivedMessageType + " message instead of " + expectedMessageType);
				}
			}
		}
		
		/// <summary>
		/// Sends a file packet by packet under operationCompletedLock and waits for 8033 between
		/// packets. Unlike performOperation, it refuses to start while DISCONNECTED or
		/// OPERATION_IN_PROGRESS, does not claim the busy state, and does not set swPerformRunning.
		/// </summary>
		private void performDownloadOperation(string operationName, string expectedMessageType,
											  Runnable sendRequestBlock, Runnable responseReceivedBlock,
											  Runnable timeoutBlock, Runnable failedLockBlock,
											  int timeout)
		{
            logger.info("performDownloadOperation(...)");
			//check if the POS is in an operational status and lock it in POS_STATUS_OPERATION_IN_PROGRESS status
			if(getBufferedPosStatusCode() == PosStatusCode.POS_STATUS_DISCONNECTED) {
				logger.error("Pos not connected starting " + operationName + " operation");
				failedLockBlock.run();
				return;
			}
			
			if(getBufferedPosStatusCode() == PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS) {
				logger.error("cannot perform " + operationName + " while another operation is in progress");
				failedLockBlock.run();
				return;
			}
			
			lock(operationCompletedLock) {
				operationInProgress = true;
				
				bool sendOperation = true;
				bool conditionTrue;
				// Fast mode waits 50 ms per packet and treats silence as leave to send the next
				// one. Normal mode waits 3000 ms, and silence stops the transfer through
				// timeoutBlock. After the last packet the wait becomes the full timeout in
				// seconds.
				int waitTimeout = ((fileSendRequest.isFastMode()) ? 50: 3000);
				while (sendOperation)
				{
					conditionTrue = false;

                    // The next packet is prepared before each send, and an attempt without an
                    // acknowledge ends the whole transfer.
                    fileSendRequest.prepareNextPacket();

                    if (!sendMessageAndWaitForAcknowledge(operationName, sendRequestBlock))
                    {
                        logger.error("Not received ACK to send file data, do not wait for " + expectedMessageType);
                        timeoutBlock.run();
                        operationInProgress = false;
                        break;
                    }

                    if (fileSendRequest.isLastPacket())
					{
						logger.info("All file data sent, wait for response");
						waitTimeout = timeout * 1000;
					}
					while(!conditionTrue)
					{
						try
						{
							conditionTrue = Monitor.Wait(operationCompletedLock, waitTimeout);
						}
						catch (Exception e)
						{
							logger.info("operationCompletedCondition.await() interrupted -> " + e.Message);
						}
						
						if(conditionTrue) {
							logger.info("A msg is received (to be checked if it is the correct response msg)");
							String receivedMessageType = operationResponseMessage.getStringFieldValue("messageType");
							int result = operationResponseMessage.getIntegerFieldValue("result", 10);
							// A message of the wrong type leaves the inner loop, and the outer
							// loop goes on to the next packet.
							if(!receivedMessageType.Equals(expectedMessageType)){
								logger.info("Received unexpected message " + receivedMessageType + " wait again");
								conditionTrue = false;
								break;
							}

							// In fast mode, the first 8033 ends the transfer, whether it comes
							// after the last packet or before it.
							if (fileSendRequest.isFastMode())
							{
                                if(fileSendRequest.isLastPacket())
                                    logger.info("Received message " + expectedMessageType + " after sending complete file");
                                else
                                    logger.info("Received message " + expectedMessageType + " before sending complete file");

                                responseReceivedBlock.run();
								sendOperation = false;
								break;
							}
							
							if(fileSendRequest.isLastPacket()) {
								logger.info("Received last " + expectedMessageType + " message, end of the download");
								responseReceivedBlock.run();
								sendOperation = false;
								break;
							}
							
							// In normal mode, a non-zero result on an intermediate packet ends the
							// transfer; a zero result moves on to the next packet.
							if(result != 0) {
								logger.info("Received " + expectedMessageType + " error reported by terminal");
								responseReceivedBlock.run();
								sendOperation = false;
								break;
							}
							break;
							
						} else {
							logger.info("no response received");
							if(fileSendRequest.isFastMode())
								break;
							
							logger.error("Not received " + expectedMessageType + " response to send file message, stop download");
							timeoutBlock.run();
							sendOperation = false;
							break;
						}
					}
				}
				
				operationInProgress = false;
			}
		}

		/// <summary>
		/// Makes up to three attempts of 3 s each, so about 9 s in the worst case. Each attempt
		/// reruns sendRequestBlock, so a retry is rebuilt with a new counter.
		/// requestAcknowledgedLock is held around the send so that the acknowledge pulse cannot
		/// come before Monitor.Wait. messageToSendLock covers only building and sending, which lets
		/// the receive thread build its own acknowledges while this thread waits.
		/// </summary>
		private bool sendMessageAndWaitForAcknowledge(string operationName, Runnable sendRequestBlock)
		{
			bool acknowledgeResult = false;
			for (int i = 0; i < 3; i++)
			{
				lock (requestAcknowledgedLock)
				{
					lock (messageToSendLock)
					{
						sendRequestBlock.run();
					}
					try
					{
						acknowledgeResult = Monitor.Wait(requestAcknowledgedLock, 3000);
					}
					catch (Exception e)
					{
						logger.error("error waiting ack " + e.Message);
						acknowledgeResult = false;
					}
				}
				if (acknowledgeResult)
				{
                    break;
				}
				logger.error("ack to " + operationName + " request not received: try to resend the message");
			}
			if (!acknowledgeResult)
			{
				logger.error("not ack to " + operationName + " request received after three attempts");
			}
			return acknowledgeResult;
		}
		//////////////////////////////////////////
		#endregion SEND MESSAGES
		
		//////////////////////////////////////////
		#region RECEIVE MESSAGES
		//////////////////////////////////////////

        [BluetoothDataReceived]
		public void onBluetoothDataReceived()
		{
			logger.info(">>> onBluetoothDataReceived()");
			byte[] dataReceived;
			while((dataReceived = bluetooth.read()).Length != 0)
			{
				logByteArray(dataReceived, "onBluetoothDataReceived");
				jalreraMessageParser.addData(dataReceived);
				
				while(jalreraMessageParser.isMessagePresent())
				{
					logger.info("detected message: start parsing");
					receivedMessage = jalreraMessageParser.parse();
					logReceivedMessageFields();
					
					// Only the immediately previous counter is remembered. Counters 5, 5 drop the
					// second message, while 5, 6, 5 accept all three.
					if(lastReceivedMessageCounter != receivedMessage.getIntegerFieldValue("messageCounter", 16))
					{
						lastReceivedMessageCounter = receivedMessage.getIntegerFieldValue("messageCounter", 16);
						String messageType = receivedMessage.getStringFieldValue("messageType");
						logger.debug("received message: messageType=" + messageType);
						// Every new message except an acknowledge (type 6) or type F is
						// acknowledged before it is handled.
						if(!messageType.Equals("6") && !messageType.Equals("F"))
							sendAckToPos();
						if(messageType.Equals("6")) {
							logger.debug("waiting for requestAcknowledgedLock in onBluetoothDataReceived");
	        				lock(requestAcknowledgedLock) {

								// Wakes the thread waiting in sendMessageAndWaitForAcknowledge. A
								// pulse with no waiter has no effect.
								Monitor.Pulse(requestAcknowledgedLock);
							}
							logger.debug("released requestAcknowledgedLock in onBluetoothDataReceived");
						} else if(messageType.Equals("A")) {
							// Types A, C, B and D are the POS's relay requests: connect the Wlan
							// link, read from it, send on it, and close it. Each handler replies
							// with its own result message.
							if(manageConnectionRequest()) {
								logger.info("bluetoothDataReceived: after connection");
							}
						} else if(messageType.Equals("C")) {
							manageReceiveDataRequest();
						} else if(messageType.Equals("B")) {
							manageSendDataRequest();
						} else if(messageType.Equals("D")) {
							manageDisconnectRequest();
							logger.info("bluetoothDataReceived: after disconnection");
						} 
						else if(messageType.Equals("17"))
						{
							lock(endSessionLock)
							{
								logger.info("received end session message");
								// Refreshes the status and slots before pulsing, so open sees the
								// new state as soon as it wakes.
								refreshStatusFromEndSessionMessage();
								Monitor.Pulse(endSessionLock);
								
								logger.info("CALL: utility - swPerformRunning = FALSE");
								// Clearing this flag lets a background task waiting to send the
								// next update kit block go ahead.
								Utility.set_swPerformRunning(false);
							}
						}
						else if(messageType.Equals("16"))
						{
							logger.info("received automatic operation message");

							startAutomaticOperation();

						}
						else if(messageType.Equals("8013"))
						{
							logger.info("8013");							// DEBUG
							// A zero result lets the update proceed. Remote options send start
							// message 0x15 at once; a local update starts sending kit blocks.
							int result = receivedMessage.getIntegerFieldValue("result", 16);
							swUpdateInfo.setRunning(true);
							if(result == 0)
							{
								logger.info("swUpdateOptions  ==  " + swUpdateOptions);		//debug1
								bImgShowOnPos = false;
								if((swUpdateOptions & 0x70000000u) != 0)
								{
									if((swUpdateOptions & 0x40000000u) != 0)
									{
										logger.info("received positive prepare software update result: allow PDM to perform install procedure on Q20");
									}
									else if((swUpdateOptions & 0x20000000u) != 0)
									{
										logger.info("received positive prepare software update result: allow to perform Remote Sw Update procedure by TMS via CL-connection");
									}
									else if((swUpdateOptions & 0x10000000u) != 0)
									{
										logger.info("received positive prepare software update result: allow to perform Remote Sw Update procedure by TMS via POS-wifi-connection");
									}
									sendStartSoftwareUpdateRequestToPos();
								}
								else
								{
									// The block sender runs as a task because it polls until
									// swPerformRunning is cleared, and only this receive thread
									// clears it, in the type-17 handler.
									Task.Factory.StartNew(() =>
									{
										logger.info("received positive prepare software update result: starting download of the update kit file");

										logger.info("CALL: utility wait - swPerformRunning = FALSE - 1");
										lock(Utility.op_lock)
										{
											while(Utility.get_swPerformRunning())
											{
												System.Threading.Thread.Sleep(200); 
											}
											logger.info("CALL: utility - SET swUpdateBgRunning = TRUE");
											Utility.set_swUpdateBgRunning(true);
										}
										sendNextUpdateKitFileDataBlock();
						        	});
								}
							}
							else
							{
								swUpdateInfo.setRunning(false);
								logger.error("received negative prepare software update result  -->  " + result);
								// A negative prepare result ends the caller's wait with FAILED.
								endPosSoftwareUpdate(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED);
							}
						}		
						else if(messageType.Equals("8014"))
						{
							int result = receivedMessage.getIntegerFieldValue("result", 16);

							logger.info("CALL: utility - SET swUpdateBgRunning = FALSE - 8014");
							// Clears the background flag so that an operation waiting in
							// performOperation on Utility.op_lock can go ahead between blocks.
							Utility.set_swUpdateBgRunning(false);

							if(result == 0)
							{
								// While more blocks remain, the next one is sent from a task,
								// which again waits out any running operation. After the last
								// block, install message 0x15 is sent, except during an image
								// show.
								if( lastUpdateKitFileDataBlock == 0)
								{
									logger.info("received positive download update file data block result: sending next one");
									Task.Factory.StartNew(() =>
									{
										logger.info("CALL: utility wait - swPerformRunning = FALSE - 2");
										lock(Utility.op_lock)
										{
											while(Utility.get_swPerformRunning())
											{
												System.Threading.Thread.Sleep(200); 
											}
											logger.info("CALL: utility - SET swUpdateBgRunning = TRUE");
											Utility.set_swUpdateBgRunning(true);
										}
										sendNextUpdateKitFileDataBlock();
						        	});
								}
								else
								{
                                    logger.info("received positive download update file data block result: starting software update on pos");
                                    
                                    if(!bImgShowOnPos) {
									    sendStartSoftwareUpdateRequestToPos();
									}
								}
							}
							else
							{
								swUpdateInfo.setRunning(false);
								logger.error("received negative download update file data block result: " + result);
								
								if(bImgShowOnPos) { 
									endPosImgShow(ImgShowResultCode.POS_IMG_SHOW__RESULT_FAILED);
								} else { 
									endPosSoftwareUpdate(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED);
								}
							}
						}
						else if(messageType.Equals("8015"))
						{
							// 8015 carries the install outcome. It is routed to the image-show or
							// the update result according to bImgShowOnPos.
							swUpdateInfo.setRunning(false);
							logger.info("(messageType.equals(\"8015\"))");		// DEBUG
							int result = receivedMessage.getIntegerFieldValue("result", 16);
							logger.info("8015 Result  -->  " + result);
							
							if(result == 0)
							{
								logger.info("received positive pos software update result: sending notification");
								
                                if(bImgShowOnPos) { 
									endPosImgShow(ImgShowResultCode.POS_IMG_SHOW_RESULT_PERFORMED);
								} else { 
									endPosSoftwareUpdate(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_PERFORMED);
								}
							}
							else
							{
								logger.error("received negative pos software update result: " + result + ": sending notification");
								
								if(bImgShowOnPos) { 
									endPosImgShow(ImgShowResultCode.POS_IMG_SHOW__RESULT_FAILED);
								} else { 
									endPosSoftwareUpdate(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED);
								}
							}
							logger.info("CALL: uitlity - SET swUpdateBgRunning = FALSE - 8015");
							Utility.set_swUpdateBgRunning(false);
						}
						else if(messageType.Equals("31"))
						{
							logger.info("messageType received:  0031");
							// Status messages are stored for polling and wake no waiting
							// operation.
							statusMessageResult = buildStatusMessageResult();
							statusMessageReceivedFlag = true;
						}
						else
						{
							logger.debug("waiting for operationCompletedLock in onBluetoothDataReceived");
		        			lock(operationCompletedLock) {
                                
                                logger.debug("acquired operationCompletedLock in onBluetoothDataReceived");
								// The message is copied, so the response stays fixed while
								// receivedMessage is replaced by the next parse.
								operationResponseMessage = new JalreraMessage(receivedMessage);
								// With no operation waiting, a message carrying receipt rows
								// becomes a service receipt and wakes nobody. The operation type
								// comes from the message type; types not listed keep the DLL
								// default.
								if(!operationInProgress && operationResponseMessage.getIntegerFieldValue("receiptNumRows", 10) > 0) {
									//asynchronous message with receipt: build a serviceOperationReceipt
									logger.info("detected asynchronous " + messageType + " message with receipt: build serviceOperationReceipt");
									OperationType operationType = OperationType.OPERATION_TYPE_DLL;
									if(messageType.Equals("8003")) {
										operationType = OperationType.OPERATION_TYPE_DLL;
									} else if(messageType.Equals("8004")) {
										operationType = OperationType.OPERATION_TYPE_CLOSESESSION;
									} else if(messageType.Equals("8005")) {
										operationType = OperationType.OPERATION_TYPE_PAYMENT;
									} else if(messageType.Equals("8007")) {
										operationType = OperationType.OPERATION_TYPE_REVERSAL;
									} else if(messageType.Equals("8011")) {
										operationType = OperationType.OPERATION_TYPE_TOTALS;
									} else if(messageType.Equals("8012")) {
										operationType = OperationType.OPERATION_TYPE_LOG_UPLOAD;
									} else if(messageType.Equals("8018")) {
										operationType = OperationType.OPERATION_TYPE_NOTIFICATION_ERROR;										
									} else if(messageType.Equals("8019")) {
										operationType = OperationType.OPERATION_TYPE_OFFLINE_OPERATIONS;
									} else if(messageType.Equals("801A")) {
										operationType = OperationType.OPERATION_TYPE_CHIP_DATA;
									} else if(messageType.Equals("8028")){
										operationType = OperationType.OPERATION_TYPE_PRE_AUTHORIZATION;
									} else if(messageType.Equals("8029")){
										operationType = OperationType.OPERATION_TYPE_REFUND;
									} else if (messageType.Equals("8021")) {
										operationType = OperationType.OPERATION_TYPE_DATA_ACQUISITION;
									} else if (messageType.Equals("8022")) {
										logger.info("(messageType.Equals(''8022''))");
										operationType = OperationType.OPERATION_TYPE_CARDINTERACTION;
									}
									// The receipt is built without client rows, from the copy just
									// stored in operationResponseMessage.
									Receipt receipt = this.buildReceipt(false);
									serviceOperationReceipt = new ServiceOperationReceipt(receipt, operationType);
									serviceOperationReceiptPresent = true;
								} else {
									// Only the types tested below wake the waiter. Any other type
									// is stored in operationResponseMessage without a pulse, so
									// the waiter keeps waiting for its own response.
									if(messageType.Equals("8027")){
										Monitor.Pulse(operationCompletedLock);
									}
									else if(messageType.Equals("8033"))
									{
										// The lock is already held here; Monitor locks are
										// re-entrant, so this is a nested acquire.
										lock(operationCompletedLock)
										{
											operationResponseMessage = new JalreraMessage(receivedMessage);
											Monitor.Pulse(operationCompletedLock);
										}
									}
									else if(messageType.Equals("8003") || messageType.Equals("800E") || messageType.Equals("8001") || messageType.Equals("8004") || messageType.Equals("8005") ||
			                	    messageType.Equals("8007") || messageType.Equals("8009") || messageType.Equals("8029") || messageType.Equals("8028") ||
			                	    messageType.Equals("8011") || messageType.Equals("8021") || messageType.Equals("8022") || messageType.Equals("801F")) {
										Monitor.Pulse(operationCompletedLock);
									}
								}
								
							}
							logger.debug("released operationCompletedLock in onBluetoothDataReceived");
						}
					}
					else
					{
						logger.warn("duplicate message detected: discarded");
					}
				}
			}
			
			logger.info("onBluetoothDataReceived exit");
        }


			
		[BluetoothConnectionDropped]
		public void onBluetoothConnectionDropped()
        {
			logger.info("onBluetoothConnectionDropped enter");
			setBufferedPosStatusCode(PosStatusCode.POS_STATUS_DISCONNECTED, null);
			lock(operationCompletedLock) {
				bluetoothConnectionDroppedDuringOperation = true;
				endPosSoftwareUpdate(PosSoftwareUpdateResultCode.POS_SOFTWARE_UPDATE_RESULT_FAILED);
				Monitor.Pulse(operationCompletedLock);
			}
			logger.info("onBluetoothConnectionDropped exit");
        }


		[WlanDataReceived]
		public void onWlanDataReceived()
		{
			// Wlan events are only logged; the relayed data is read on demand in
			// manageReceiveDataRequest.
			logger.info("onWlanDataReceived");
		}


		[WlanConnectionDropped]
		public void onWlanConnectionDropped()
        {
			logger.info("onWlanConnectionDropped");
        }
		//////////////////////////////////////////
		#endregion RECEIVE MESSAGES

		//////////////////////////////////////////
		#region BUILD RESULTS
		//////////////////////////////////////////

        string buildTerminalIdFrom(JalreraMessage jalreraMessage)
		{
			logger.info("buildTerminalIdFrom");
			String result = jalreraMessage.getStringFieldValue("terminalId");
			if(String.IsNullOrEmpty(result)) {
				//the terminalId was omitted
				logger.info("terminalId IsNullOrEmpty!!!");
				result = bufferedTerminalIds[0];
			}
			
			return result;
		}

        /// <summary>
        /// A missing or empty stan becomes "000000".
        /// </summary>
        string buildStanFrom(JalreraMessage jalreraMessage)
		{
			String result = jalreraMessage.getStringFieldValue("stan");
			if(String.IsNullOrEmpty(result)) {
				result = "000000";
			}
			
			return result;
		}

        /// <summary>
        /// A missing or empty transactionId falls back to the id the caller passed in.
        /// </summary>
        String buildTransactionIdFrom(JalreraMessage jalreraMessage, BufferedTransactionParameters bufferedTransactionParameters)
		{
			String result = jalreraMessage.getStringFieldValue("transactionId");
			if(String.IsNullOrEmpty(result)) {
				result = bufferedTransactionParameters.transactionId;
			} 
			
			return result;
		}

        /// <summary>
        /// Both fields must be non-empty and not "000000" for the response's values to be used; the
        /// date then gets the prefix "20". If either check fails, both date and time come from the
        /// local clock.
        /// </summary>
        void buildDateTimeForTransactionResult(TransactionResult result)
        {
			String transactionDate = operationResponseMessage.getStringFieldValue("transactionDate");
			String transactionTime = operationResponseMessage.getStringFieldValue("transactionTime");
			
			if((transactionDate.Length > 0) && (transactionTime.Length > 0) && !transactionDate.Equals("000000") && !transactionTime.Equals("000000")) {
				result.setTransactionDate("20" + transactionDate);
				result.setTransactionTime(transactionTime);
			} else {
				logger.info("date and time not present: insert local time in TransactionResult");
				TransactionDate localDateTime = new TransactionDate();
				result.setTransactionDate(localDateTime.getMessageDate());
				result.setTransactionTime(localDateTime.getMessageTime());
			}
        }

        RebootResult buildRebootResult(TransactionResultCode transactionResultCode)
        {
            logger.info("buildRebootResult");
            RebootResult result = new RebootResult();
            result.setTransactionResult(transactionResultCode);
			return result;
        }

        /// <summary>
        /// Fills the fields shared by every transaction result from operationResponseMessage. An
        /// action code of "0" is widened to "000"; any other value is copied unchanged.
        /// </summary>
        void buildTransactionResult(TransactionResult result, TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
            logger.info("buildTransactionResult");
            result.setPosId(buildPosIdFrom(operationResponseMessage));
			result.setTerminalId(buildTerminalIdFrom(operationResponseMessage));
			result.setTransactionId(buildTransactionIdFrom(operationResponseMessage, bufferedTransactionParameters));
			result.setTransactionResult(transactionResultCode);
			if(operationResponseMessage.getStringFieldValue("actionCode") == "0")
				result.setActionCode("000");
			else
				result.setActionCode(operationResponseMessage.getStringFieldValue("actionCode"));
            buildDateTimeForTransactionResult(result);
			result.setStan(buildStanFrom(operationResponseMessage));
		}

        /// <summary>
        /// Decodes receiptDataFields as a run of records, each an id byte followed by its data and
        /// ended by a 0xFF byte. For bytes 03 41 42 FF 05 43 FF, id 3 gets the bytes 41 42 and id 5
        /// gets 43. Ids 0 to 24 go to their own setter, and any other id is logged and skipped.
        /// Returns null when the field is absent.
        /// </summary>
        ReceiptExtendedData buildReceiptExtendedData()
        {
            ReceiptExtendedData receiptExtendedData = null;

			CLBuffer receiptDataFields = operationResponseMessage.getBinaryFieldValue("receiptDataFields");

			if(receiptDataFields != null) {
				logger.info("receiptDataFields  ==  " + receiptDataFields);			//DEBUG
				receiptExtendedData = new ReceiptExtendedData();


				byte[] byteArrayReceiptDataFields = receiptDataFields.getDataBuffer();

				int Length = byteArrayReceiptDataFields.Length;
				logger.info("byteArrayReceiptDataFields.Length  ==  " + byteArrayReceiptDataFields.Length);
				logger.info("byteArrayReceiptDataFields  ==  " + Utility.byteArrayToAsciiHex(byteArrayReceiptDataFields));

                for (int i = 0; i < Length; i++)
				{
					// The byte at i is the id. The inner loop looks for the next 0xFF from i
					// itself, so an id byte of 0xFF yields an empty record with id 255, which the
					// default case skips.
					int fieldId = byteArrayReceiptDataFields[i];

					for(int j = i; j<Length; j++)
					{
						if(byteArrayReceiptDataFields[j].Equals((byte)0xFF))
						{
							CLBuffer fieldDataBlock = new CLBuffer(Utility.ArrayCopyOfRange(byteArrayReceiptDataFields, (i+1), j));
							logger.info("-->  fieldId  ==  " + fieldId + ":   fieldDataBlock  ==  " + Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
							switch(fieldId)
							{
								case 0:
									receiptExtendedData.setTicketNumberEcho(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 1:
									receiptExtendedData.setWarnCardIn(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 2:
									receiptExtendedData.setTransactionIdentifier(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 3:
									receiptExtendedData.setAid(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 4:
									receiptExtendedData.setTvr(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 5:
									receiptExtendedData.setAc(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 6:
									receiptExtendedData.setIad(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 7:
									receiptExtendedData.setArc(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 8:
									receiptExtendedData.setAppl_label(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 9:
									receiptExtendedData.setAtc(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 10:
									receiptExtendedData.setTcc(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 11:
									receiptExtendedData.setTt(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 12:
									receiptExtendedData.setTrCC(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 13:
									receiptExtendedData.setUn(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 14:
									receiptExtendedData.setTsi(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 15:
									receiptExtendedData.setTac(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 16:
									receiptExtendedData.setCvmr(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 17:
									receiptExtendedData.setAuc(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 18:
									receiptExtendedData.setAip(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 19:
									receiptExtendedData.setIac(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 20:
									receiptExtendedData.setCid(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 21:
									receiptExtendedData.setOps(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 22:
									receiptExtendedData.setApplPN(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 23:
									receiptExtendedData.setCtq(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;
								case 24:
									receiptExtendedData.setAid_l16(Utility.byteArrayToString(fieldDataBlock.getDataBuffer()));
									break;

								default:
									logger.info("Error:  UNKNOWN Receipt FieldId!!!");
									break;
							}
							// Moves i to the terminator, so the outer loop's increment lands on
							// the next id. Bytes after the last 0xFF form no record and are
							// ignored.
							i = j;
							break;
						}
					}
				}
            }
            else
            {
            	logger.info("receiptDataFields  ==  null");			//DEBUG
            }
            return receiptExtendedData;
        }

        /// <summary>
        /// Fills a payment result from operationResponseMessage. PERFORMED is downgraded to DENIED
        /// unless paymentResult is 1, and card and technology types come from the technologyType
        /// bitmap as in the refund builder. The receipt is built with client rows, and extended
        /// data is attached when present.
        /// </summary>
        PaymentResult buildPaymentResult(TransactionResultCode transactionResultCode, BufferedTransactionParameters bufferedTransactionParameters)
		{
			logger.info(">>> buildPaymentResult");
			PaymentResult result = new PaymentResult();
			
			buildTransactionResult(result, transactionResultCode, bufferedTransactionParameters);
			
			if(result.getTransactionResult() == TransactionResultCode.RESULT_TRANSACTION_PERFORMED) {
				//keep it for backward compatibility with POS not setting the paymentResult field
				if(operationResponseMessage.getIntegerFieldValue("paymentResult", 10) != 1) {
					result.setTransactionResult(TransactionResultCode.RESULT_TRANSACTION_DENIED);
				}
			}

			result.setAmount(operationResponseMessage.getIntegerFieldValue("amount", 10));
			result.setCashbackAmount(operationResponseMessage.getIntegerFieldValue("cashbackAmount", 10));
			result.setPan(operationResponseMessage.getStringFieldValue("pan"));
			int technologyTypeBitmap = operationResponseMessage.getIntegerFieldValue("technologyType", 16);
			if((technologyTypeBitmap & 0x0800) != 0) {
				result.setCardType(CardTypeCode.CARD_TYPE_PAGOBANCOMAT);
			} else {
				result.setCardType(CardTypeCode.CARD_TYPE_CREDIT);
			}
			
			if((technologyTypeBitmap & 0x8000) != 0) {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_MAGNETIC_STRIPE);
			} else if((technologyTypeBitmap & 0x4000) != 0) {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACT_CHIP);
			} else if((technologyTypeBitmap & 0x2000) != 0) {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_CONTACTLESS_CHIP);
			} else {
				result.setTechnologyType(TechnologyTypeCode.TECHNOLOGY_TYPE_NONE);
			}
			
			result.setEmvApplicationId(operationResponseMessage.getStringFieldValue("aid"));
			result.setAcquirerId(operationResponseMessage.getStringFieldValue("acquirerId"));
			result.setAcquirerName(operationResponseMessage.getStringFieldValue("acquirerName"));
			result.setApprovalCode(operationResponseMessage.getStringFieldValue("approvalCode"));
			result.setMerchantId(operationResponseMessage.getStringFieldValue("merchantId"));
			result.setAddData(operationResponseMessage.getStringFieldValue("field48Data") + operationResponseMessage.getStringFieldValue("field62AddData") + operationResponseMessage.getStringFieldValue("addData"));
			result.setPosMessage("");

			var receiptExtendedData = this.buildReceiptExtendedData();
            if (receiptExtendedData != null)
            {
                result.setReceiptExtendedData(receiptExtendedData);
            }
            else
                logger.info("buildReceiptExtendedData(operationResponseMessage)  -->  null");

            this.buildReceiptFor(result, true);

			return result;
		}
		
		/// <summary>
		/// Builds rows 1 to receiptNumRows from the receiptRowNText and receiptRowNAttributes
		/// fields, stopping at the first row with no attributes field. Attributes shorter than two
		/// bytes are zero-padded. For example, attributes 48 00 without client rows give
		/// DOUBLE_HEIGHT only: 0x08 is set, 0x40 is set but client rows are off, and 0x80 is clear.
		/// </summary>
		Receipt buildReceipt(bool clientRowsPresent)
		{
			logger.debug(">>> buildReceipt(bool clientRowsPresent)");
			Receipt receipt = new Receipt();
			for(int rowNum = 1; rowNum <= operationResponseMessage.getIntegerFieldValue("receiptNumRows", 10); rowNum++) {
				String rowTextField = "receiptRow" + rowNum + "Text";
				String rowAttributeField = "receiptRow" + rowNum + "Attributes";
				
				CLBuffer rowAttributesBuffer = operationResponseMessage.getBinaryFieldValue(rowAttributeField);
				if(rowAttributesBuffer == null) {
					logger.error("receipt row " + rowNum + " attributes not present: receipt truncated");
					break;
				}
				int receiptRowAttributes = 0;
				
				byte[] byteArray = rowAttributesBuffer.getDataBuffer();
				if(byteArray == null || byteArray.Length < 2) {
					byte[] paddedArray = new byte[2];
					if(byteArray != null) {
						Array.Copy(byteArray, paddedArray, byteArray.Length);
					}
					byteArray = paddedArray;
				}
				if((byteArray[0] & 0x08) != 0) {
					receiptRowAttributes |= ReceiptRow.ROW_ATTRIBUTE_DOUBLE_HEIGHT;
				}
				if((byteArray[0] & 0x20) != 0) {
					receiptRowAttributes |= ReceiptRow.ROW_ATTRIBUTE_COMPRESSED;
				}
				if((byteArray[1] & 0x10) != 0) {
					receiptRowAttributes |= ReceiptRow.ROW_ATTRIBUTE_SIGNATURE;
				}
				// With both bits 0x80 and 0x40 clear, the row belongs to the merchant copy, and
				// also to the client copy when client rows are enabled.
				if((byteArray[0] & 0xC0) == 0) {
					//merchant/customer row
					receiptRowAttributes |= (clientRowsPresent ? ReceiptRow.ROW_ATTRIBUTE_CLIENT : 0) | ReceiptRow.ROW_ATTRIBUTE_MERCHANT;
				}
				if((byteArray[0] & 0x40) != 0 && clientRowsPresent) {
					receiptRowAttributes |= ReceiptRow.ROW_ATTRIBUTE_CLIENT;
				}
				if((byteArray[0] & 0x80) != 0) {
					receiptRowAttributes |= ReceiptRow.ROW_ATTRIBUTE_MERCHANT;
				}
				
				ReceiptFormatter rf = new ReceiptFormatter();
				
				String rawString = operationResponseMessage.getStringFieldValue(rowTextField);
				String formattedString = rf.format(rawString, byteArray);
				// Each formatted row goes through replaceCurrencySignWithEuro before it is added.
				formattedString = replaceCurrencySignWithEuro(formattedString);
				
				receipt.addReceiptRow(new ReceiptRow(formattedString, receiptRowAttributes));
			}
			return receipt;
		}

        /// <summary>
        /// Build the receipt both for transaction result and close session result
        /// </summary>
        void buildReceiptFor(TransactionResult result, bool clientReceiptPresent)
		{
			logger.debug(">>> buildReceiptFor(TransactionResult result, bool clientReceiptPresent)");
			logger.debug("operationResponseMessage.getIntegerFieldValue''receiptNumRow'', 10)  -->  " + operationResponseMessage.getIntegerFieldValue("receiptNumRows", 10));
			if(operationResponseMessage.getIntegerFieldValue("receiptNumRows", 10) > 0) {
				result.setReceipt(this.buildReceipt(clientReceiptPresent));
			} else {
				result.setReceipt(null);
			}
			
		}


		//////////////////////////////////////////
		#endregion BUILD RESULTS
		

		#region for Stub

		private String replaceCurrencySignWithEuro(String stringValue)
		{
			return stringValue.Replace("�", "€");
		}

		/// <summary>
		/// Logs the length and then a hex dump at debug level, sixteen bytes per line. While
		/// noLogCardIntercation is true, only the length is logged.
		/// </summary>
		private void logByteArray(byte[] byteArray, String name)
		{
            logger.debug("2 >>>  logByteArray [" + StaticStatus.noLogCardIntercation +  "] (byte[] byteArray, string name)");
			StringBuilder sb = new StringBuilder();
			sb.Append(name + ": byteArrayLength: " + byteArray.Length);
			
			if(!noLogCardIntercation)
			{
				for(int j = 0; j < byteArray.Length; j++)
				{
					if(j % 16 == 0) {
						sb.Append('\n');
					}
					
					sb.Append(Utility.byteToHighNibble(byteArray[j]));
					sb.Append(Utility.byteToLowNibble(byteArray[j]));
				}
			}
			logger.debug(sb.ToString());
		}
		
		/// <summary>
		/// Same dump as logByteArray, written at info level.
		/// </summary>
		private void logByteArrayInfo(byte[] byteArray, String name)
		{
			logger.info("3 >>>  logByteArray [" + StaticStatus.noLogCardIntercation +  "] (byte[] byteArray, string name)");					//DEBUG
			StringBuilder sb = new StringBuilder();
			sb.Append(name + ": byteArrayLength: " + byteArray.Length);
			if(!noLogCardIntercation)
			{
				for(int j = 0; j < byteArray.Length; j++)
				{
					if(j % 16 == 0) {
						sb.Append('\n');
					}
					
					sb.Append(Utility.byteToHighNibble(byteArray[j]));
					sb.Append(Utility.byteToLowNibble(byteArray[j]));
				}
			}
			
			logger.info(sb.ToString());
		}
		
		private void logTransactionResult(TransactionResult transactionResult)
		{
			logger.info("logTransactionResult");
			String log = "";

            log += "operationType: " + transactionResult.getOperationType() + "\n"; 
            log += "posId: " + transactionResult.getPosId() + "\n";
            log += "terminalId: " + transactionResult.getTerminalId() + "\n";
            log += "transactionId: " + transactionResult.getTransactionId() + "\n";
            log += "transactionResult: " + transactionResult.getTransactionResult() + "\n";
            log += "stan: " + transactionResult.getStan() + "\n";
            log += "transactionDate: " + transactionResult.getTransactionDate() + "\n";
            log += "transactionTime: " + transactionResult.getTransactionTime() + "\n";
			
			logger.info("transactionResult: \n " + log);
			
			if(transactionResult.isReceiptPresent()) {
				logReceipt(transactionResult.getReceipt());
			} else {
				logger.debug("receipt not present");
			}
		}
		
		/// <summary>
		/// Writes each row as its flags in brackets (D double height, C compressed, S signature)
		/// followed by its text in angle brackets. Rows are numbered from 1.
		/// </summary>
		private void logReceipt(Receipt receipt)
		{
			String receiptString = "";
			for(int i = 1; i <= receipt.getNumReceiptRows(); i++) {
			
				ReceiptRow receiptRow = receipt.getReceiptRowByRowNumber(i);
				receiptString += '[';
				if((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_DOUBLE_HEIGHT) != 0) {
					receiptString += 'D';
				}
				if((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_COMPRESSED) != 0) {
					receiptString += 'C';
				}
				if((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_SIGNATURE) != 0) {
					receiptString += 'S';
				}
				receiptString += ']';
				
				receiptString += " <";
				
				receiptString += receiptRow.getText();
				
				receiptString += ">";
				
				receiptString += '\n';
			}
			
			logger.debug("receipt:\n" + receiptString);
		}
		
		private void logReceivedMessageFields()
		{
			String structuredFieldString = "";
			int numFields = receivedMessage.numberOfFields();
			for(int i = 0; i < numFields; i++) {
				String fieldName = receivedMessage.fieldNameByIndex(i);
				// Card data (PAN, tracks) stays out of the log while card logging is suppressed.
				structuredFieldString += fieldName + (noLogCardIntercation ? "" : "=" + receivedMessage.getStringFieldValue(fieldName)) + "\n";
			}
			logger.debug("received message fields:\n" + structuredFieldString);
		}
		
		void manageSendDataRequest()
		{
			// Forwards the bytes to the Wlan link and replies with message 0x800B and result 0.
			CLBuffer dataToSend = receivedMessage.getBinaryFieldValue("dataToSend");
			logger.info("manageSendDataRequest: " + dataToSend.getDataBuffer().Length + " bytes to send");
			wlan.send(dataToSend.getDataBuffer());
			sendSendDataResultToPos(0);
		}
		
		/// <summary>
		/// Closes a connected Wlan link first, then opens it to the requested host. A missing
		/// address or a port of 0 counts as failure. It replies with message 0x800A, result 0 on
		/// success or MPOS_CONNECTION_ERROR otherwise, and returns true only on success.
		/// </summary>
		bool manageConnectionRequest()
		{
			bool result = false;
			//get ip and port
			string ipAddress = receivedMessage.getStringFieldValue("hostIpAddress");
			int tcpPort = receivedMessage.getIntegerFieldValue("hostIpPort", 10);
			
			logger.info("manageConnectionRequest: ipAddress=" + ipAddress + " tcpPort=" + tcpPort);
			
			if(wlan.getStreamServerStatus() == StreamServer.StreamServerStatus.STREAM_SERVER_CONNECTED) {
				logger.warn("manageConnectionRequest: wlan already connected: disconnecting...");
				wlan.close();
			}
			
			// The status is checked again after the close. A link still connected at this point is
			// reported as a connection error.
			if(wlan.getStreamServerStatus() != StreamServer.StreamServerStatus.STREAM_SERVER_CONNECTED) {
				bool success;
				if(!string.IsNullOrEmpty(ipAddress) && tcpPort != 0) {
					wlan.setIpAddress(ipAddress);
					wlan.setTcpPort(tcpPort);
					logger.info("manageConnectionRequest: connecting to ip: " + wlan.getIpAddress() + " port: " + wlan.getTcpPort());
					success = wlan.open(this);
				} else {
					//malformed
					logger.error("connection parameters invalid");
					success = false;
				}
				
				if(success) {
					logger.info("manageConnectionRequest: active wlan communication");
					sendConnectionResultToPos(0);
					result = true;
				} else {
					logger.error("manageConnectionRequest: error opening wlan communication");
					sendConnectionResultToPos(JalreraMposResult.MPOS_CONNECTION_ERROR);
				}
			} else {
				logger.error("manageConnectionRequest: wlan: unable to connect: streamServerStatus=" + wlan.getStreamServerStatus());
				sendConnectionResultToPos(JalreraMposResult.MPOS_CONNECTION_ERROR);
			}

			return result;
		}

		private void sendConnectionResultToPos(int result)
		{
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x800A);
			
			this.messageToSend.addStringFieldValue("userId", userID);
			messageToSend.addStringFieldValue("result", formatResultString(result));
			sendMessageToPos();
		}
		
		/// <summary>
		/// Eight uppercase hex digits: 0 gives "00000000", 26 gives "0000001A" and -1 gives
		/// "FFFFFFFF".
		/// </summary>
		private String formatResultString(int result)
		{
			//kind of uppercase hex format
			return String.Format("{0:X8}", result);
		}
		
		void manageReceiveDataRequest()
		{
			int bytesToRead = receivedMessage.getIntegerFieldValue("bytesToRead", 10);
			// A negative byte count is clamped to 0 before reading.
			if(bytesToRead < 0) {
				bytesToRead = 0;
			}
			
			logger.info("manageReceiveDataRequest: " + bytesToRead + " bytes to read");
			
			byte[] data = wlan.read(bytesToRead);
			
			logger.info("manageReceiveDataRequest: " + data.Length + " bytes read");
			
			// Replies with message 0x800C, result 0 and whatever bytes were read, possibly fewer
			// than requested.
			sendReceiveDataResultToPos(0, data);
		}
		
		private void sendReceiveDataResultToPos(int result, byte[] byteArray)
		{
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x800C);
			
			this.messageToSend.addStringFieldValue("result", formatResultString(result));
			this.messageToSend.addBinaryFieldValue("receivedData", new CLBuffer(byteArray));
            
			sendMessageToPos();
		}

		void manageDisconnectRequest()
		{
			logger.info("manageDisconnectRequest: disconnection request");
			// Closes the Wlan link and replies with message 0x800D and result 0.
			wlan.close();
			sendDisconnectResultToPos(0);
		}

		private void sendDisconnectResultToPos(int result)
		{
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x800D);

			messageToSend.addStringFieldValue("result", formatResultString(result));
			sendMessageToPos();
		}

		//////////////////////////////////////////
		#endregion for Stub
		
		private void refreshStatusFromEndSessionMessage()
		{
			logger.info(">>> refreshStatusFromEndSessionMessage()");
			//	reading capabilities bitmaps of POS and TIDs enabled for connection

			PosStatusCode posStatusCode = PosStatusCode.POS_STATUS_TO_CONFIGURE;
			int[] gtStatusCodes = new int[5];
			List<TidInfo> tidInfoList = new List<TidInfo>();
			for(int i = 0; i < 5; i++) {
								
				try{
					string terminalIdFieldName = "GT" + i + "terminalID";
					bufferedTerminalIds[i] = receivedMessage.getStringFieldValue(terminalIdFieldName);
 					if(bufferedTerminalIds[i].Length == 0) {
 						continue;
 					}

					string gtStatusFieldName = "GT" + i + "status";
					gtStatusCodes[i] = receivedMessage.getIntegerFieldValue(gtStatusFieldName, 16);

					String gtTIDAbilitationField = "GT" + i + "TIDAbilitation";
					setBufferedTIDAbilitationCode(i, receivedMessage.getLongFieldValue(gtTIDAbilitationField, 16));

					logger.info("  GT" + string.Format("{0:d}", i) + ": TID " + bufferedTerminalIds[i] + " status: "
						+ string.Format("{0:X}", gtStatusCodes[i])
						+ " TidAbilitation: " + string.Format("{0:X}", bufferedTIDAbilitationCodes[i]));
					
					if(gtStatusCodes[i] < 0x12) {
						setBufferedGtStatusCode(i, PosStatusCode.POS_STATUS_TO_CONFIGURE, null);
					} else if(gtStatusCodes[i] < 0x30) {
						setBufferedGtStatusCode(i, PosStatusCode.POS_STATUS_TO_RECOVER, null);
					} else {
						setBufferedGtStatusCode(i, PosStatusCode.POS_STATUS_OPERATIVE, null);
						posStatusCode = PosStatusCode.POS_STATUS_OPERATIVE;
					}

					string curencyFieldName  = "GT" + i + "currency";
					string countryCodeFieldName = "GT" + i + "countryCode";
					if(bufferedTerminalIds[i] != null)
					{
						if(bufferedTerminalIds[i].Length > 0)
						{
							TidInfo tidInfo = new TidInfo();
							tidInfo.setTid(bufferedTerminalIds[i]);
							tidInfo.setPosStatusCodeTid(getBufferedGtStatusCode(i));
							tidInfo.setOriginalIndex(i);
							tidInfo.setTidAbilitations(bufferedTIDAbilitationCodes[i]);
							string sCurrencyValue = receivedMessage.getStringFieldValue(curencyFieldName);
							logger.debug("receivedMessage.getStringFieldValue(GT" + i + "currency)  -->  " + sCurrencyValue);
							tidInfo.currency = sCurrencyValue;
							string sCountryCodeValue = receivedMessage.getStringFieldValue(countryCodeFieldName);
							logger.debug("receivedMessage.getStringFieldValue(GT" + i + "countryCode)  -->  " + sCountryCodeValue);
							tidInfo.countrycode = sCountryCodeValue;

							tidInfoList.Add(tidInfo);
						}
						else
							logger.info("bufferedTerminalIds[" + i + "].isEmpty()  -->  true");
					}
					else
						logger.info("bufferedTerminalIds[" + i + "]  == null");
				
				}catch{
					// An exception while reading a slot's fields skips the rest of that slot and
					// moves on to the next one.
					logger.debug("GT(" + i + ")  Not info in 0017");
				}
			}
			logger.info("tidInfoList.Count  -->  " + tidInfoList.Count);
			// posInfo's list is replaced as a whole and holds only slots with a terminal id.
			posInfo.setTidInfoList(tidInfoList);
			 
			// The null allow-list makes this unconditional: it overwrites any state,
			// OPERATION_IN_PROGRESS included.
			setBufferedPosStatusCode(posStatusCode, null);
			logger.info("status refreshed: bufferedPosStatusCode=" + getBufferedPosStatusCode());
			
			bufferedPosId = buildPosIdFrom(receivedMessage);
			
			bufferedPosSoftwareVersion = receivedMessage.getStringFieldValue("softwareVersion");
			
			posInfo.setSoftwareRelease(bufferedPosSoftwareVersion);
			posInfo.setProductCode(receivedMessage.getStringFieldValue("productCode"));
			posInfo.setProductRelease(receivedMessage.getStringFieldValue("productRelease"));
			
			posInfo.setMatricola(receivedMessage.getStringFieldValue(EnumExtensions.getFieldName(TlvTags.matricolaTerminale)));

			string sCapabilitiesBitmap = receivedMessage.getStringFieldValue("capabilitiesBitmap");

			logger.debug("sCapabilitiesBitmap  ==  " + sCapabilitiesBitmap);
			long lCapabilitiesBitmap;
			// The capabilities bitmap is parsed as hex; if parsing fails, posInfo keeps its
			// earlier bitmap.
			if(long.TryParse(sCapabilitiesBitmap, System.Globalization.NumberStyles.HexNumber, null, out lCapabilitiesBitmap))
			{
				posInfo.setCapabilitiesBitmap(lCapabilitiesBitmap);
			}
			else
			{
				logger.error("** ERROR long.TryParse(sCapabilitiesBitmap, out lCapabilitiesBitmap)  -->  false");
			}
			logger.debug("posInfo.getCapabilitiesBitmap()  ==  " + posInfo.getCapabilitiesBitmap());
			if((posInfo.getCapabilitiesBitmap() & 0x80000000L) != 0)
				asyncPosSoftwareUpdateSupported = true;
			else
				asyncPosSoftwareUpdateSupported = false;
			logger.info("asyncPosSoftwareUpdateSupported  ==  " + asyncPosSoftwareUpdateSupported);

			logger.info("status refreshed:\n bufferedPosStatusCode = " + getBufferedPosStatusCode() +
				"\n bufferedPosId = " + bufferedPosId +
				"\n bufferedTerminalId[0] = " + bufferedTerminalIds[0] +
				"\n bufferedPosSoftwareVersion = " + bufferedPosSoftwareVersion + 
				"\n --- posInfo valorization --- \n posInfo.getSoftwareRelease = " + posInfo.getSoftwareRelease() +
				"\n posInfo.productCode = " + posInfo.getProductCode() +
				"\n posInfo.productRelease = " + posInfo.getProductRelease() +
				"\n posInfo.getMatricola = " + posInfo.getMatricola() +
				"\n posInfo.getCapabilitiesBitmap = " + posInfo.getCapabilitiesBitmap() +
				"\n posInfo.getTidInfoList().Count = " + posInfo.getTidInfoList().Count +
				"\n --- tidInfoList valorization --- \n");
			if(posInfo.getTidInfoList().Count > 0)
			{
				for(int x = 0; x < posInfo.getTidInfoList().Count; x++)
				{
					logger.info("posInfo.getTidInfoList()[ " + x + " ].getTid()  -->  " + posInfo.getTidInfoList()[x].getTid());
					logger.info("posInfo.getTidInfoList()[ " + x + " ].getOriginalIndex()  -->  " + posInfo.getTidInfoList()[x].getOriginalIndex());
					logger.info("posInfo.getTidInfoList()[ " + x + " ].getPosStatusCodeTid()  -->  " + posInfo.getTidInfoList()[x].getPosStatusCodeTid());
					logger.info("posInfo.getTidInfoList()[ " + x + " ].getTidAbilitations()  -->  " + posInfo.getTidInfoList()[x].getTidAbilitations());
					logger.info("posInfo.getTidInfoList()[ " + x + " ].countrycode  -->  " + posInfo.getTidInfoList()[x].countrycode);				//DEBUG
					logger.info("posInfo.getTidInfoList()[ " + x + " ].currency  -->  " + posInfo.getTidInfoList()[x].currency);					//DEBUG
				}
			}
		}

		/// <summary>
		/// Compare-and-set on the POS state under bufferedPosStatusCodeLock. A null allow-list
		/// always writes. Otherwise it writes only when the current state is in the list, and
		/// returns whether it wrote.
		/// </summary>
		private bool setBufferedPosStatusCode(PosStatusCode posStatusCode, PosStatusCode[] allowedPosStatusCodes)
		{
			bool result = false;
			logger.info("Access Method Log:  setBufferedPosStatusCode ( ... )");
			lock(bufferedPosStatusCodeLock) {
				if(checkPosStatusCondition(allowedPosStatusCodes)) {
					bufferedPosStatusCode = posStatusCode;
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Writes a slot status under bufferedPosStatusCodeLock, gated by the POS-wide state, not
		/// by the slot's own status.
		/// </summary>
		private bool setBufferedPosStatusCode(int idx, PosStatusCode gtStatusCode, PosStatusCode[] allowedPosStatusCodes)
		{
			bool result = false;
			lock(bufferedPosStatusCodeLock) {
				if(checkPosStatusCondition(allowedPosStatusCodes)) {
					bufferedGtStatusCodes[idx] = gtStatusCode;
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// The allow-list check compares the POS-wide state, not the slot's status.
		/// </summary>
		private bool setBufferedGtStatusCode(int idx, PosStatusCode gtStatusCode, PosStatusCode[] allowedPosStatusCodes)
		{
			bool result = false;
			lock(bufferedGtStatusCodeLock) {
				if(checkPosStatusCondition(allowedPosStatusCodes)) {
					bufferedGtStatusCodes[idx] = gtStatusCode;
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Stores one slot's abilitation under bufferedTIDAbilitationCodeLock and returns true.
		/// </summary>
		private bool setBufferedTIDAbilitationCode(int idx, long gtTIDAbilitationCode)
		{
			bool result = false;

			lock(bufferedTIDAbilitationCodeLock) {
				bufferedTIDAbilitationCodes[idx] = gtTIDAbilitationCode;
				result = true;
			}
			return result;
		}

		private PosStatusCode getBufferedPosStatusCode()
		{
			// Before init creates the lock, this reports OPERATION_IN_PROGRESS, so callers treat
			// the POS as busy and connectPos refuses.
			if(bufferedPosStatusCodeLock == null) {
				return PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS;
			}
			
			PosStatusCode buffered;
			lock(bufferedPosStatusCodeLock) {
				buffered = bufferedPosStatusCode;
			}
			return buffered;
		}

		private long getBufferedTIDAbilitationCode(int idx)
		{
			long buffered;
			lock(bufferedGtStatusCodeLock) {
				buffered = bufferedTIDAbilitationCodes[idx];
			}
			return buffered;
		}

		/// <summary>
		/// Reads bufferedPosStatusCode directly, without taking a lock itself.
		/// </summary>
		private bool checkPosStatusCondition(PosStatusCode[] allowedPosStatusCodes)
		{
			if(allowedPosStatusCodes == null) {
				return true;
			}
			
			for(int i = 0; i < allowedPosStatusCodes.Length; i++) {
				if(allowedPosStatusCodes[i] == bufferedPosStatusCode) {
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Answers a type-16 request for an automatic operation. The busy state is claimed only
		/// from OPERATIVE, and the reply 0x8016 carries result "00000000" if it was claimed or
		/// "00000001" if not.
		/// </summary>
		private void startAutomaticOperation()
		{
			
			bool operationAvailable = setBufferedPosStatusCode(PosStatusCode.POS_STATUS_OPERATION_IN_PROGRESS,
					new PosStatusCode[] {PosStatusCode.POS_STATUS_OPERATIVE});
			
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x8016);
			
			this.messageToSend.addStringFieldValue("userId", userID);
			messageToSend.addStringFieldValue("result", formatResultString(operationAvailable ? 0 : 1));
			sendMessageToPos();
		}
		
		/// <summary>
		/// Sends one kit block as message 0x14 with the last-block flag and the current
		/// storageOffset. For example, with 9216-byte blocks the second block is sent with offset
		/// 9216.
		/// </summary>
		private void sendDownloadFileDataRequestToPos(CLBuffer dataBlock, int lastDataBlockFlag)
		{
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x14);
			
			this.messageToSend.addStringFieldValue("userId", userID);
			messageToSend.addBinaryFieldValue("fileDataBlock", dataBlock);
			messageToSend.addIntegerFieldValue("lastFileDataBlockFlag", lastDataBlockFlag, 10);
			messageToSend.addIntegerFieldValue("offset", (int)storageOffset, 10);
			sendMessageToPos();
		}

		private void sendStartSoftwareUpdateRequestToPos()
		{
			// Install request 0x15, sent after the last kit block or straight after a positive
			// 8013 for a remote update.
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x15);
			this.messageToSend.addStringFieldValue("userId", userID);
			sendMessageToPos();
		}
		
		/// <summary>
		/// Reads the next block of up to 9216 bytes. The block that reaches the end of the file (or a
		/// short read) is marked as the last one and closes the stream.
		/// </summary>
		public void sendNextUpdateKitFileDataBlock()
		{
			// With no open stream, nothing is sent, so no 8014 follows and no further block is
			// requested.
			if(updateKitFileInputStream == null)
				return;
			try
			{
				int blockSize = 9216;
				byte[] dataBlock = new byte[blockSize];

				int bytesRead = updateKitFileInputStream.Read(dataBlock, 0, blockSize);
				
				// A 20000-byte kit reads 9216, 9216 and 1568 bytes; the third read is short and
				// marks the last block. A kit of exactly 18432 bytes marks its second block as
				// last, because the position then equals the length.
				if(bytesRead < blockSize || updateKitFileInputStream.Position >= updateKitFileInputStream.Length) {
					lastUpdateKitFileDataBlock = 1;
					try
					{
						updateKitFileInputStream.Dispose();
					}
					catch (Exception e)
					{
						logger.error("sendNextUpdateKitFileDataBlock: error closing file input stream: " + e.Message);
					}
					updateKitFileInputStream = null;
				}
				
				logger.info("read block of " + bytesRead + " bytes from update kit file (lastUpdateKitFiledataBlock: " + lastUpdateKitFileDataBlock);
				
				if(bytesRead > 0) {
					CLBuffer dataBlockBuffer = new CLBuffer(Utility.ArrayCopyOfRange(dataBlock, 0, bytesRead));
					lock(messageToSendLock)
					{
						sendDownloadFileDataRequestToPos(dataBlockBuffer, lastUpdateKitFileDataBlock);
					}
					// The offset advances only after the send, so each block carries its own start
					// offset.
					storageOffset += bytesRead;
					swUpdateInfo.setSendsize((int)storageOffset);
				}
			}
			catch (Exception e)
			{
				String errorMsg = "sendNextUpdateKitFileDataBlock: error reading file: ";
				if(e is System.Runtime.InteropServices.COMException)
				{
					errorMsg += "(" + ((System.Runtime.InteropServices.COMException)e).ErrorCode + "): ";
				}
				
				errorMsg += e.Message;
				
				logger.error(errorMsg);
			}
		}

		/// <summary>
		/// Zeroes the wait interval first, which makes the wait loop in posSoftwareUpdate stop
		/// after its next wake. The result is recorded and the waiter pulsed only while an update
		/// is running, so a later call changes nothing else.
		/// </summary>
		public void endPosSoftwareUpdate(PosSoftwareUpdateResultCode result)
		{
			logger.info("Access Method Log:  endPosSoftwareUpdate()");
			Utility.timeoutswupdate = 0;
			lock(posSoftwareUpdateLock) {
				logger.info("Log after posSoftwareUpdateLock.lock()");				// DEBUG
				logger.info("posSoftwareUpdateRunning  ==  " + posSoftwareUpdateRunning);			// DEBUG
				if(posSoftwareUpdateRunning) {
					posSoftwareUpdateResultCode = result;
					Monitor.Pulse(posSoftwareUpdateLock);
				}
			}
		}

		/// <summary>
		/// Reads one slot status under bufferedGtStatusCodeLock; idx must be 0 to 4.
		/// </summary>
		PosStatusCode getBufferedGtStatusCode(int idx)
		{
			PosStatusCode buffered;
			lock(bufferedGtStatusCodeLock) {
				buffered = bufferedGtStatusCodes[idx];
			}
			return buffered;
		}


		/// <summary>
		/// An empty serial number gives just "MPAY-".
		/// </summary>
		string buildPosIdFrom(JalreraMessage jalreraMessage)
		{
			return "MPAY-" + jalreraMessage.getStringFieldValue("posSerialNumber");
		}

		private void sendSendDataResultToPos(int result)
		{
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x800B);
			
			messageToSend.addStringFieldValue("result", formatResultString(result));

			sendMessageToPos();
		}

		// SB32531_SB31693
		public void cancelTransaction()
		{
			lock(messageToSendLock)
			{
				messageToSend = new JalreraMessage();
				addHeaderDataToMessageToSend(0x30);

				this.messageToSend.addStringFieldValue("userId", userID);
				sendMessageToPos(); 
			}
		}

		/// <summary>
		/// Sends refund request 0x29 and waits up to 300 s for 8029. The technology bitmap 240 is
		/// written with radix 16, that is 0xF0. A timeout or busy POS gives a placeholder that uses
		/// this call's amount.
		/// </summary>
		public RefundResult refund(String terminalId, int amount, String idtrx)
		{
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters();
			bufferedTransactionParameters.transactionId = idtrx;
			bufferedAmount = amount;
			
			Runnable sendRequestBlock = new Runnable(() =>
			{
				messageToSend = new JalreraMessage();
				addHeaderDataToMessageToSend(0x29);
				
				this.messageToSend.addStringFieldValue("userId", userID);
				this.messageToSend.addStringFieldValue("terminalId", terminalId);
				this.messageToSend.addStringFieldValue("transactionId", idtrx);
				this.messageToSend.addIntegerFieldValue("amount", amount, 10);
				this.messageToSend.addStringFieldValue("currency", "978");
				this.messageToSend.addIntegerFieldValue("technologyBitmap", 240, 16);
				
				sendMessageToPos();
			});
			
			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				logger.info("received 8029 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.refundResult = buildRefundResult(resultCode, bufferedTransactionParameters); 
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.refundResult = buildNullRefundResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.refundResult = buildNullRefundResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});
			
			int timeoutSeconds = 300;

			this.performOperation("refund", "8029", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.refundResult;
		}

		/// <summary>
		/// Sends preauthorization request 0x28 with the optype and code and waits up to 300 s for
		/// 8028. The amount is stored for the placeholder results.
		/// </summary>
		public PreAuthorizationResult preAuthorization(String terminalId, int amount, String idtrx, int optype, String preAuthCode, String addDataField47, String addDataField48)
        {
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters(){transactionId = idtrx};
			bufferedAmount = amount;

			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.messageToSend = new JalreraMessage();
				this.addHeaderDataToMessageToSend(0x28);

				this.messageToSend.addStringFieldValue("terminalId", terminalId);
				this.messageToSend.addStringFieldValue("userId", userID);
				this.messageToSend.addStringFieldValue("transactionId", idtrx);
				this.messageToSend.addStringFieldValue("preauth_code", preAuthCode);
				this.messageToSend.addStringFieldValue("field47AddData", addDataField47);
				this.messageToSend.addStringFieldValue("field48AddData", addDataField48);
				this.messageToSend.addIntegerFieldValue("optype", optype, 10);
				this.messageToSend.addIntegerFieldValue("amount", amount, 10);
				this.messageToSend.addStringFieldValue("currency", "978");

				this.sendMessageToPos();
			});

			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				this.preAuthorizationResult = buildPreAuthorizationResult(resultCode, bufferedTransactionParameters);
			});
			
			Runnable timeoutBlock = new Runnable(() =>
			{
				this.preAuthorizationResult = buildNullPreAuthorizationResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});
			
			Runnable failedLockBlock = new Runnable(() =>
			{
				this.preAuthorizationResult = buildNullPreAuthorizationResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});
			
			int timeoutSeconds = 300;

			this.performOperation("PreAuthorization", "8028", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.preAuthorizationResult;
		}

		public TotalsResult totalsSession(String terminalId, int optype)
		{ 
			// An empty transaction id means that a response without transactionId leaves the
			// result's id empty.
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters(){transactionId = ""};

			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.messageToSend = new JalreraMessage();
				this.addHeaderDataToMessageToSend(0x11);

				this.messageToSend.addStringFieldValue("terminalId", terminalId);
				this.messageToSend.addStringFieldValue("userId", userID);
				this.messageToSend.addIntegerFieldValue("optype", optype, 10);
				this.sendMessageToPos();
			});

			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
				logger.info("received 8011 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.totalsResult = buildTotalsSessionResult(resultCode, bufferedTransactionParameters);
			});

			Runnable timeoutBlock = new Runnable(() =>
			{
				this.totalsResult = buildNullTotalsSessionResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, bufferedTransactionParameters);
			});

			Runnable failedLockBlock = new Runnable(() =>
			{
				this.totalsResult = buildNullTotalsSessionResult(TransactionResultCode.RESULT_POS_BUSY, bufferedTransactionParameters);
			});

			int timeoutSeconds = 300;

			this.performOperation("Totals", "8011", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

			return this.totalsResult;
		}

        /// <summary>
        /// Sends data-acquisition request 0x21 and waits up to 300 s for 8021. A timeout gives
        /// RESULT_TIMEOUT and a busy POS gives RESULT_HARDWARE_ERROR, each as the result's integer
        /// value.
        /// </summary>
        public DataAcquisitionResult DataAcquisition(DataAcquisitionRequest dataAcquisitionRequest)
        {
            Runnable sendRequestBlock = new Runnable(() =>
            {
                this.messageToSend = new JalreraMessage();
                this.addHeaderDataToMessageToSend(0x21);

                this.messageToSend.addStringFieldValue("userId", userID);
                this.messageToSend.addIntegerFieldValue("actionValue", dataAcquisitionRequest.actionValue, 10);
                this.messageToSend.addIntegerFieldValue("timeout", dataAcquisitionRequest.timeout, 16);
				this.messageToSend.addStringFieldValue("customerCancel", dataAcquisitionRequest.customerCancel?"1":"0");
				this.messageToSend.addStringFieldValue("showOnDisplay", dataAcquisitionRequest.showOnDisplay?"1":"0");
				this.sendMessageToPos();
            });

            Runnable responseReceivedBlock = new Runnable(() =>
            {
                int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
                DataAcquisitionResultCode resultCode = DataAcquisitionResultCodeExtension.GetValue(jalreraMposResult);
                logger.info("received NEW CODE message with jalreraMposResult=" + jalreraMposResult +
                    " remapped into resultCode=" + resultCode);
                this.dataAcquisitionResult = buildDataAcquisitionResponse(resultCode);
            });

            Runnable timeoutBlock = new Runnable(() =>
            {
                this.dataAcquisitionResult = buildNullDataAcquisitionResponse(DataAcquisitionResultCode.RESULT_TIMEOUT);
            });

            Runnable failedLockBlock = new Runnable(() =>
            {
                this.dataAcquisitionResult = buildNullDataAcquisitionResponse(DataAcquisitionResultCode.RESULT_HARDWARE_ERROR);
            });

            int timeoutSeconds = 300;

            this.performOperation("dataAcquisition", "8021", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, false);

            return this.dataAcquisitionResult;
        }

	public CardInteractionResultExt CardInteraction(CardInteractionRequest cardInteractionRequest)
	{
		logger.info("CardInteraction Command = " + cardInteractionRequest.cardInteractionCommand);			// DEBUG
		// A cancel command is sent straight away, with no acknowledge wait and no response, and
		// the method returns null. Every other command goes through performOperation and waits up
		// to 300 s for 8022, whose resultCode is read in base 10.
		if(cardInteractionRequest.cardInteractionCommand == CardInteractionCommand.CANCEL_COMMAND)
		{
			notElabResponseAPDU = true;

			this.messageToSend = new JalreraMessage();
			this.addHeaderDataToMessageToSend(0x22);

			this.messageToSend.addStringFieldValue("userId", userID);
			this.messageToSend.addStringFieldValue("commandCode", cardInteractionRequest.cardInteractionCommand);
			this.messageToSend.addStringFieldValue("apduCommand", cardInteractionRequest.apduCommands);
			this.messageToSend.addIntegerFieldValue("huntingTime", cardInteractionRequest.huntingTime, 10);
			this.messageToSend.addIntegerFieldValue("magOptions", cardInteractionRequest.magOptions, 16);
			this.messageToSend.addIntegerFieldValue("iccOption", cardInteractionRequest.iccOption, 16);
			this.messageToSend.addIntegerFieldValue("ctlsOption", cardInteractionRequest.ctlsOption, 16);
			this.messageToSend.addIntegerFieldValue("samSlot", cardInteractionRequest.samSlot, 10);
			this.messageToSend.addIntegerFieldValue("powerOff", cardInteractionRequest.powerOff?1:0, 10);
			this.messageToSend.addIntegerFieldValue("lastcmd", cardInteractionRequest.lastcmd?1:0, 10);

			this.sendMessageToPos();

			return null;
		}
		else
		{
			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.messageToSend = new JalreraMessage();
				this.addHeaderDataToMessageToSend(0x22);

				this.messageToSend.addStringFieldValue("userId", userID);
				this.messageToSend.addStringFieldValue("commandCode", cardInteractionRequest.cardInteractionCommand);
				this.messageToSend.addStringFieldValue("apduCommand", cardInteractionRequest.apduCommands);
				this.messageToSend.addIntegerFieldValue("huntingTime", cardInteractionRequest.huntingTime, 10);
				this.messageToSend.addIntegerFieldValue("magOptions", cardInteractionRequest.magOptions, 16);
				this.messageToSend.addIntegerFieldValue("iccOption", cardInteractionRequest.iccOption, 16);
				this.messageToSend.addIntegerFieldValue("ctlsOption", cardInteractionRequest.ctlsOption, 16);
				this.messageToSend.addIntegerFieldValue("samSlot", cardInteractionRequest.samSlot, 10);
				this.messageToSend.addIntegerFieldValue("powerOff", cardInteractionRequest.powerOff?1:0, 10);
				this.messageToSend.addIntegerFieldValue("lastcmd", cardInteractionRequest.lastcmd?1:0, 10);

				this.sendMessageToPos();
			});

			Runnable responseReceivedBlock = new Runnable(() =>
			{
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("resultCode", 10);
				CardInteractionResultCode resultCode = CardInteractionResultCodeExtension.GetValue(jalreraMposResult);
				logger.info("received NEW CODE message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + resultCode);
				this.cardInteractionResult = buildCardInteractionResult(resultCode);
			});

			Runnable timeoutBlock = new Runnable(() =>
			{
				this.cardInteractionResult = buildNullCardInteractionResult(CardInteractionResultCode.RESULT_POS_COMMUNICATION_ERROR);
			});

			Runnable failedLockBlock = new Runnable(() =>
			{
				this.cardInteractionResult = buildNullCardInteractionResult(CardInteractionResultCode.RESULT_POS_BUSY);
			});

			int timeoutSeconds = 300;

			this.performOperation("cardInteraction", "8022", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds, true);

			return this.cardInteractionResult;
		}

	}

        /// <summary>
        /// Sends Wi-Fi request 0x27 and waits up to 300 s for 8027. The receive handler pulses 8027
        /// like any other reply type.
        /// </summary>
        public PosWifiOpReqResult posWifiOpReq(int opOptions, PosWifiAPconn posWifiAPconn)
        {
            Runnable sendRequestBlock = new Runnable(() =>
            {
                this.sendPosWifiOperationRequestToPos(opOptions, posWifiAPconn);
            });

            Runnable responseReceivedBlock = new Runnable(() =>
            {
                int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
                TransactionResultCode resultCode = remapJalreraMposResult(jalreraMposResult);
                this.posWifiOpReqResult = buildPosWifiOpReqResult(resultCode);
            });

            Runnable timeoutBlock = new Runnable(() =>
            {
				this.posWifiOpReqResult = buildNullPosWifiOpReqResult(TransactionResultCode.RESULT_POS_COMMUNICATION_ERROR, opOptions);
            });

            Runnable failedLockBlock = new Runnable(() =>
            {
				this.posWifiOpReqResult = buildNullPosWifiOpReqResult(TransactionResultCode.RESULT_POS_BUSY, opOptions);
            });

            int timeoutSeconds = 300;

            this.performOperation("posWifiOpReq", "8027", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds,
                    false);

            return this.posWifiOpReqResult;
        }

		private void sendPosWifiOperationRequestToPos(int opOptions, PosWifiAPconn posWifiAPconn)
        {
             logger.debug("Access Method Log:  sendPosWifiOperationRequestToPos( " + opOptions + ", posWifiAPconn )");
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x27);

			// opOptions selects the request: 1 is scan (0x2000); 2 is connect, with static
			// addressing (0x4000) when the caller's option has bit 0x4000 and DHCP (0x8000)
			// otherwise; 4 is disconnect (0x1000); 8 is status (0x0800). Any other value sends the
			// message with no wifiConnOpt field.
			int wifiConnOpt;
			if(opOptions == 1)
			{
				logger.debug("Wifi Scan Request operationOpt");
				wifiConnOpt = 0x2000;
				this.messageToSend.addIntegerFieldValue(
					"wifiConnOpt", wifiConnOpt, 16);
			}
			else if(opOptions == 2)
			{
				logger.debug("Wifi Connection Request operationOpt");
				this.messageToSend.addStringFieldValue(
					"wifiSSID", posWifiAPconn.getWifiSSID());
				this.messageToSend.addStringFieldValue(
					"wifiPwd", posWifiAPconn.getWifiPwd());
				int posWifiConnOpt = posWifiAPconn.getWifiConnOpt();
				logger.debug("wifiConnOpt  ==  " + posWifiConnOpt);
				if((posWifiConnOpt & 0x4000) != 0)
				{
					logger.debug("Wifi Connection Request without DHCP");
					wifiConnOpt = 0x4000;
        
					this.messageToSend.addStringFieldValue(
						"wifiStaticIp", posWifiAPconn.getWifiStaticIp());
					this.messageToSend.addStringFieldValue(
						"wifiGtw", posWifiAPconn.getWifiGtw());
					this.messageToSend.addStringFieldValue(
						"wifiGtwBkp", posWifiAPconn.getWifiGtwBkp());
					this.messageToSend.addStringFieldValue(
						"wifiSubnetMask", posWifiAPconn.getWifiSubnetMask());
					this.messageToSend.addStringFieldValue(
						"wifiPrimaryDNS", posWifiAPconn.getWifiPrimaryDNS());
				}
				else
				{
					logger.debug("Wifi Connection Request with DHCP (staticIP)");
					wifiConnOpt = 0x8000;
				}
				this.messageToSend.addIntegerFieldValue(
					"wifiConnOpt", wifiConnOpt, 16);
			} 
			else if(opOptions == 4)
			{
				logger.debug("Wifi Disconnection Request operationOpt");
				wifiConnOpt = 0x1000;
				this.messageToSend.addIntegerFieldValue(
					"wifiConnOpt", wifiConnOpt, 16);        
			}
			else if(opOptions == 8)
			{
				logger.debug("Wifi Status Request operationOpt");
				wifiConnOpt = 0x0800;
				this.messageToSend.addIntegerFieldValue(
					"wifiConnOpt", wifiConnOpt, 16);        
			}
			else
			{
				logger.error("default error case: operationOpt NOT defined");
			}
		
			sendMessageToPos();
        }

		/// <summary>
		/// Records the image-show result only while posSoftwareUpdateRunning is true.
		/// </summary>
		public void endPosImgShow(ImgShowResultCode result)
		{
			lock(posSoftwareUpdateLock) {
				if(posSoftwareUpdateRunning) {
					imageShowResultCode = result;
					Monitor.Pulse(imageShowCondition);
				}
			}
		}
		
		/// <summary>
		/// The id set here goes into the userId field of most requests; after init it is "".
		/// </summary>
		public void setUserID(String UserID)
		{
			userID = UserID;
		}

		/// <summary>
		/// posWifiPerfOp 0x8000 and 0x4000 both map to the connect code. A scan reply's list is
		/// split into access points on ';' and each point on ','; for example, "a,-40;b,-70" gives
		/// two entries. A point with no comma gets only its essid, and parts after the second are
		/// ignored.
		/// </summary>
		PosWifiOpReqResult buildPosWifiOpReqResult(TransactionResultCode transactionResultCode)
        {
            logger.info("Access Method Log:  buildPosWifiOpResult(TransactionResultCode transactionResultCode)");
            PosWifiOpReqResult posWifiOpReqResult = new PosWifiOpReqResult();
            posWifiOpReqResult.setResult(transactionResultCode);

            int posWifiPerfOp = operationResponseMessage.getIntegerFieldValue("posWifiPerfOp", 16);

            if(posWifiPerfOp == 0x8000)
            {
	            posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_CONN_OP_REQ);
            }
            else if(posWifiPerfOp == 0x4000)
            {
	            posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_CONN_OP_REQ);
            }
            else if(posWifiPerfOp == 0x2000)
            {
	            posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_SCAN_OP_REQ);
	            string posWifiConnList = operationResponseMessage.getStringFieldValue("posWifiConnList");
	            int strLen = posWifiConnList.Length;
		        if(posWifiConnList != null && strLen > 0)
		        {
				    string[] posWifiAPList = posWifiConnList.Split(';');
				    if(posWifiAPList != null)
				    {
				    	int posWifiAPListLen = posWifiAPList.Length;
					    for(int i = 0; i < posWifiAPListLen; i++)
						{
							PosWifiAPdata posWifiAPdata = new PosWifiAPdata();
							// Each element is "essid,rssi".
							string[] posWifiAPListElement = posWifiAPList[i].Split(',');
							if(posWifiAPListElement != null)
							{
								int posWifiAPListElementLen = posWifiAPListElement.Length;
								for(int j = 0; j < posWifiAPListElementLen; j++)
								{
									if (j == 0) {
										posWifiAPdata.setEssid(posWifiAPListElement[j]);
									}
									else if (j == 1) {
										posWifiAPdata.setRssi(posWifiAPListElement[j]);
									}
								}
							}
							posWifiOpReqResult.addPosWifiConnectionListElement(posWifiAPdata);
						}					
				    }
		        }
            }
            else if(posWifiPerfOp == 0x1000)
            {
	            posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_DISCONN_OP_REQ);
            }
            else if(posWifiPerfOp == 0x0800)
            {
	            posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_STATUS_OP_REQ);
            }
            else
            {
	            posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_UNDEF_OP_REQ);
            }

            int posWifiConnStatus = operationResponseMessage.getIntegerFieldValue("posWifiConnStatus", 16);
            // The status integer goes through Enum.Parse as a decimal string. A numeric string
            // parses even when no named member has that value.
            PosWifiOpReqResultStatusCode enumReqStatusCode = (PosWifiOpReqResultStatusCode)Enum.Parse(typeof(PosWifiOpReqResultStatusCode), posWifiConnStatus.ToString());
            
            posWifiOpReqResult.setPosWifiOpReqResultStatusCode(enumReqStatusCode);
            if(posWifiOpReqResult.getPosWifiOpReqResultStatusCode().Equals(PosWifiOpReqResultStatusCode.POS_WIFI_OP_RESULT_STATUS_CONNECTED))
            {
	            // The connected access point is split on ';' rather than ','. The first part is
	            // the essid and the second the rssi.
	            string posWifiConnAP = operationResponseMessage.getStringFieldValue("posWifiConnAP");
	            int strLen = posWifiConnAP.Length;
		        if(posWifiConnAP != null && strLen > 0)
		        {
					string[] posWifiAPParams = posWifiConnAP.Split(';');
					if(posWifiAPParams != null)
					{
						int posWifiAPListElementLen = posWifiAPParams.Length;
						PosWifiAPdata posWifiAPdata = new PosWifiAPdata();
						for(int j = 0; j < posWifiAPListElementLen; j++)
						{
							if (j == 0) {
								posWifiAPdata.setEssid(posWifiAPParams[j]);
							}
							else if (j == 1) {
								posWifiAPdata.setRssi(posWifiAPParams[j]);
							}
						}
						posWifiOpReqResult.setPosWifiAPcurr(posWifiAPdata);
					}				
				}
            }

            return posWifiOpReqResult;
        }

	/// <summary>
	/// The placeholder's request code follows the caller's opOptions in the same way the request
	/// did, with no current access point.
	/// </summary>
	PosWifiOpReqResult buildNullPosWifiOpReqResult(TransactionResultCode transactionResultCode, int opOptions)
        {
			PosWifiOpReqResult posWifiOpReqResult = new PosWifiOpReqResult();

			posWifiOpReqResult.setResult(transactionResultCode);
			
			if(opOptions == 1) {
				posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_SCAN_OP_REQ);
			}
			else if(opOptions == 2) {
				posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_CONN_OP_REQ);
			} 
			else if(opOptions == 4) {

				posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_DISCONN_OP_REQ); 
			}
			else if(opOptions == 8) {
				posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_STATUS_OP_REQ);
			}
			else {
				posWifiOpReqResult.setPosWifiOpReqCode(PosWifiOpReqCode.POS_WIFI_UNDEF_OP_REQ);
			}

			posWifiOpReqResult.setPosWifiAPcurr(null);
		
			if(posWifiOpReqResult.getPosWifiAPList() != null)
			{
				posWifiOpReqResult.getPosWifiAPList().Clear();
			}
			
			return posWifiOpReqResult;
        }

#region Send file to Terminal

		/// <summary>
		/// Sends file message 0x33 with the file details and one packet. fileOwner is added only
		/// when non-empty. When getNextPacket returns null, nothing is sent, so that attempt gets
		/// no acknowledge.
		/// </summary>
		public void sendSendFileToTerminalRequestToPos(FileSendRequest fileSendRequest)
		{
			logger.debug("sendSendFileToTerminalRequestToPos(...)");
			messageToSend = new JalreraMessage();
			addHeaderDataToMessageToSend(0x33);

			this.messageToSend.addStringFieldValue("userId", userID);
			messageToSend.addStringFieldValue("fileName", fileSendRequest.getFileName());
			messageToSend.addIntegerFieldValue("fileType", (int)fileSendRequest.getFileType(), 16);
			messageToSend.addIntegerFieldValue("fileSize", fileSendRequest.getFileSize(), 10);

            if (fileSendRequest.getFileOwner() != null && fileSendRequest.getFileOwner().Length > 0)
                messageToSend.addStringFieldValue("fileOwner", fileSendRequest.getFileOwner());

            messageToSend.addIntegerFieldValue("fastMode", (fileSendRequest.isFastMode()?1:0), 10);

            FileSendRequestPacket packet = fileSendRequest.getNextPacket();
			if(packet == null)
				return;
			
			messageToSend.addIntegerFieldValue("fileOffset", packet.getOffset(), 10);
			messageToSend.addBinaryFieldValue("fileData", new CLBuffer(packet.getData()));
			messageToSend.addIntegerFieldValue("lastPacket", (packet.IsLast()?1:0), 10);
			sendMessageToPos();
		}

		/// <summary>
		/// Stores the request for performDownloadOperation and waits for 8033. The result is the
		/// response's base-16 "result" converted with Enum.ToObject, so a value with no named
		/// member still becomes a SendFileToTerminalResult.
		/// </summary>
		public SendFileToTerminalResult sendFileToTerminal(FileSendRequest fileSendRequest)
        {
			logger.info("sendFileToTerminal(...)");
			this.fileSendRequest = fileSendRequest;
			BufferedTransactionParameters bufferedTransactionParameters = new BufferedTransactionParameters(){transactionId = ""};

			Runnable sendRequestBlock = new Runnable(() =>
			{
				this.sendSendFileToTerminalRequestToPos(fileSendRequest);
			});

			Runnable responseReceivedBlock = new Runnable(() =>
			{
				logger.info("responseReceivedBlock");
				int jalreraMposResult = operationResponseMessage.getIntegerFieldValue("result", 16);
				this.sendFileToTerminalResult = (SendFileToTerminalResult)System.Enum.ToObject(typeof(SendFileToTerminalResult), jalreraMposResult);
				logger.info("received 8033 message with jalreraMposResult=" + jalreraMposResult +
					" remapped into resultCode=" + this.sendFileToTerminalResult);
			});

			Runnable timeoutBlock = new Runnable(() =>
			{
				logger.info("timeoutBlock");
				this.sendFileToTerminalResult = SendFileToTerminalResult.RESULT_POS_COMMUNICATION_ERROR;
			});

			Runnable failedLockBlock = new Runnable(() =>
			{
				logger.info("failedLockBlock");
				this.sendFileToTerminalResult = SendFileToTerminalResult.RESULT_POS_BUSY;
			});

			int timeoutSeconds = 300;

			this.performDownloadOperation("sendFileToTerminal", "8033", sendRequestBlock, responseReceivedBlock, timeoutBlock, failedLockBlock, timeoutSeconds);

			return this.sendFileToTerminalResult;
        }
#endregion	Send File To Terminal

		/// <summary>
		/// Reads the code (base 10) and text of a type-31 message from receivedMessage.
		/// </summary>
		private StatusMessageResult buildStatusMessageResult()
		{
			logger.info(">>> buildStatusMessageResult()");
			StatusMessageResult statusMessageResult  = new StatusMessageResult();

			statusMessageResult.setCode(receivedMessage.getIntegerFieldValue("code", 10));
			statusMessageResult.setDescription(receivedMessage.getStringFieldValue("statusMessage"));

			logger.info("Status Message Result code  ==  " + statusMessageResult.getCode());
			logger.info("Status Message Result description  ==  " + statusMessageResult.getDescription());

			return statusMessageResult;
		}

        public StatusMessageResult getStatusMessageResult()
		{
			return statusMessageResult;
		}

        /// <summary>
        /// Callers poll getStatusMessageReceivedFlag and clear the flag here after reading
        /// getStatusMessageResult.
        /// </summary>
        public void setStatusMessageReceivedFlag(bool statusMessagereceivedFlag)
		{
			logger.info(">>> setStatusMessagereceivedFlag (bool statusMessagereceivedFlag)");
			this.statusMessageReceivedFlag = statusMessagereceivedFlag;
		}

		public bool getStatusMessageReceivedFlag()
		{
			logger.debug(">>> getStatusMessagereceivedFlag()");
			return this.statusMessageReceivedFlag;
		}

		/// <summary>
		/// Per-call holder captured by an operation's lambdas. It supplies the caller's transaction
		/// id when the response omits one, and fills the placeholder results.
		/// </summary>
		private class BufferedTransactionParameters
		{
			public string transactionId;
		}
		
	}
}
