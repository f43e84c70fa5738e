/*
 * Turns a JalreraMessage, read through its named string and integer fields, into one framed byte
 * array for the terminal protocol. build picks a body writer from the hexadecimal messageType.
 * Each writer appends BER-TLV objects to berBuffer through the addBerEncoded helpers, some of them
 * nested inside a constructed tag. The frame is then put together in buffer in a fixed order:
 * header, 4-byte body length, body, ETX, then a CRC32 over everything between the leading STX and
 * the ETX. The buffers are instance fields that each build call replaces, so the helpers are only
 * meaningful during a build call.
 */
using System;

using MPos.ConnectionLayer.Common;
using MPos.ConnectionLayer.Ber;

namespace MPos.ConnectionLayer.Plugin {
    /// <summary>
    /// Holds the frame and body buffers between the steps of one build call; the helper methods
    /// read these fields instead of taking them as parameters.
    /// </summary>
    public class JalreraMessageBuilder {

        /// <summary>
        /// STX starts the frame and ETX closes the part covered by the CRC; appendCrc32ToBuffer
        /// leaves both bytes out of the checksum.
        /// </summary>
        private static readonly byte STX = 0x02;
        private static readonly byte ETX = 0x03;

        /// <summary>
        /// Fixed version byte written right after the two message type bytes in every header.
        /// </summary>
        private static readonly byte PROTOCOL_VERSION = 0x01;

        /// <summary>
        /// Byte widths for the message type and counter in the header; message types such as 0x800A
        /// need both type bytes, and the counter gets a single byte.
        /// </summary>
        private static readonly int MESSAGE_TYPE_SIZE = 2;
        private static readonly int MESSAGE_COUNTER_SIZE = 1;

        /// <summary>
        /// The body length is always written as this many bytes, placed between the header and the
        /// body.
        /// </summary>
        private static readonly int MESSAGE_BODY_LENGTH_SIZE = 4;
        /// <summary>
        /// buffer collects the whole frame, while berBuffer collects only the TLV body so its
        /// length can be measured before the frame is written.
        /// </summary>
        private CLBuffer buffer;
        private BerTlv berTlv;
        private CLBuffer berBuffer;

        /// <summary>
        /// The body is encoded first into berBuffer, because appendSize needs the body length
        /// before the body itself is copied into the frame.
        /// </summary>
        public byte[] build(JalreraMessage jalreraMessage) {
            // Fresh buffers on every call keep data from an earlier message out of this frame.
            buffer = new CLBuffer();

            this.berTlv = new BerTlv();
            this.berBuffer = new CLBuffer();

            // messageType is parsed as hexadecimal, so "800B" gives 0x800B and selects the
            // send-data result body. A type with no matching case leaves the body empty, but the
            // frame is still built with a zero body length.
            switch (jalreraMessage.getIntegerFieldValue("messageType", 16)) {
                case 0x1F: //REBOOT_TERMINAL
                    this.buildRebootRequestBody(jalreraMessage);
                    break;
                case 0x01: //LOCKSTARTUP
                    this.buildAuthenticationRequestBody(jalreraMessage);
                    break;
                case 0x800A: //CONNECTION_BROKEN
                    this.buildConnectionResultBody(jalreraMessage);
                    break;
                case 0x800B: //SEND_DATA_RC
                    this.buildSendDataResultBody(jalreraMessage);
                    break;
                case 0x800C: //RECEIVE_DATA_RC
                    this.buildReceiveDataResultBody(jalreraMessage);
                    break;
                case 0x800D: //DISCONNECT
                    this.buildDisconnectResultBody(jalreraMessage);
                    break;
                case 0x03: //GET_GT
                    this.buildPrimoDllRequestBody(jalreraMessage);
                    break;
                case 0x0E: //GET STATUS
                    this.buildGetStatusRequestBody(jalreraMessage);
                    break;
                case 0x04: //CLOSE_SESSION
                    this.buildCloseSessionRequestBody(jalreraMessage);
                    break;
                case 0x05: //PAYMENT
                    this.buildPaymentRequestBody(jalreraMessage);
                    break;
                case 0x07: //REVERSAL
                    this.buildReversalRequestBody(jalreraMessage);
                    break;
                case 0x08: //GET_LAST_RESULT
                    this.buildGetLastResultRequestBody(jalreraMessage);
                    break;
                case 0x11: //TOTALS
                    this.buildTotalsRequestBody(jalreraMessage);
                    break;
                case 0x13: //PREPARE_SOFTWARE_UPDATE
                    this.buildPrepareSoftwareUpdateRequestBody(jalreraMessage);
                    break;
                case 0x14: //DOWNLOAD_FILE_DATA (ChunkSw Update dll)
                    this.buildDownloadFileDataRequestBody(jalreraMessage);
                    break;
                case 0x15: //START_SOFTWARE_UPDATE
                    this.buildStartSoftwareUpdateRequestBody(jalreraMessage);
                    break;
                case 0x8016: //START_AUTOMATIC_OPERATION_RESULT
                    this.buildStartAutomaticOperationResultBody(jalreraMessage);
                    break;
                case 0x09: //START_MENU
                    this.buildStartMenuRequestBody(jalreraMessage);
                    break;
                case 0x0801: //ON_CUSTOMIZED_PAYMENT_STARTED
                    this.buildOnCustomizedPaymentStartedRequestBody(jalreraMessage);
                    break;
                case 0x0802: //ON_CUSTOMIZED_PAYMENT_STOPPED
                    this.buildOnCustomizedPaymentStoppedRequestBody(jalreraMessage);
                    break;
                case 0x29: //REFUND
                    this.buildRefundRequestBody(jalreraMessage);
                    break;
                case 0x28: //PREAUTH MESSAGETYPE
                    this.buildPreAuthorizationRequestBody(jalreraMessage);
					break;
				case 0x21: //DATA_ACQ
					this.buildDataAcquisitionRequestBody(jalreraMessage);
					break;
				case 0x22: //CARD_INT
					this.buildCardInteractionRequestBody(jalreraMessage);
					break;
				case 0x27: //SET_GT_WIFI_DATA
					this.buildPosWifiOpRequestBody(jalreraMessage);
					break;
                case 0x33: //SEND_FILE
                    this.buildSendFileRequestBody(jalreraMessage);
                    break;
            }
            // The header is written only after the body is complete; it goes into buffer first, so
            // it still comes before the body in the output.
            this.appendHeader(jalreraMessage);
            // The length counts only the TLV body bytes, not the header, ETX or CRC.
            this.appendSize();
            // Copies the finished TLV body into the frame after the length field.
            this.buffer.appendDataBlock(this.berBuffer.getDataBuffer());
            // Must come last, because the CRC is computed over the bytes already in buffer.
            this.appendTail();

            // The result is STX, header, length, body, ETX and then the CRC bytes.
            return this.buffer.getDataBuffer();
        }

        /// <summary>
        /// The amount is left-padded to 12 characters and the currency to 4 before they are
        /// converted from ASCII hex.
        /// </summary>
        private void buildOnCustomizedPaymentStartedRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x02 }, jalreraMessage.getStringFieldValue("amount"), 12);
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x5F, 0x2A }, jalreraMessage.getStringFieldValue("currency"), 4);
        }
        /// <summary>
        /// Here the technology bitmap is always encoded, while the payment and pre-authorization
        /// bodies add it only when it is non-empty.
        /// </summary>
        private void buildRefundRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x17 }, jalreraMessage.getStringFieldValue("transactionId"));
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x68 }, jalreraMessage.getStringFieldValue("extTrxId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x18 }, jalreraMessage.getStringFieldValue("technologyBitmap"));
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x02 }, jalreraMessage.getStringFieldValue("amount"), 12);
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x5F, 0x2A }, jalreraMessage.getStringFieldValue("currency"), 4);
            /* Macchina e tipo di richiesta supportano l'uso del TerminalID */
			string terminalId = jalreraMessage.getStringFieldValue("terminalId");
			// The terminal ID tag is left out only when the field is exactly the empty string.
			if (terminalId != "") {
				this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, terminalId);
			}
        }

        /// <summary>
        /// Pre-authorization follows the payment layout and adds an operation type tag and a
        /// pre-authorization code tag.
        /// </summary>
        private void buildPreAuthorizationRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x17 }, jalreraMessage.getStringFieldValue("transactionId"));
            // The bitmap is optional here; a null or empty value leaves tag 9F8618 out.
            if (!String.IsNullOrEmpty(jalreraMessage.getStringFieldValue("technologyBitmap"))) {
                 this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x18 }, jalreraMessage.getStringFieldValue("technologyBitmap"));
            }
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x02 }, jalreraMessage.getStringFieldValue("amount"), 12);
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x5F, 0x2A }, jalreraMessage.getStringFieldValue("currency"), 4); 
			// optype is padded to 2 characters; totals use the same field under tag 9F861F
			// instead.
			this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x82, 0x2F }, jalreraMessage.getStringFieldValue("optype"), 2);
			// preauth_code is sent as plain string bytes, not ASCII hex.
			this.addBerEncodedStringValue(new byte[] { 0xDF, 0x4F }, jalreraMessage.getStringFieldValue("preauth_code"));

            // The additional-data fields are added only when they are non-null and non-empty.
            string field47AddData = jalreraMessage.getStringFieldValue("field47AddData");
			if (!string.IsNullOrEmpty(field47AddData)) {
            	this.addBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x04 }, field47AddData);
            }

            string field48AddData = jalreraMessage.getStringFieldValue("field48AddData");
            if (!string.IsNullOrEmpty(field48AddData)) {
                this.addBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x07 }, field48AddData);
            }

            /* Macchina e tipo di richiesta supportano l'uso del TerminalID */
			string terminalId = jalreraMessage.getStringFieldValue("terminalId");
			if (terminalId != "") {
				this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, terminalId);
			}
        }

		/// <summary>
		/// Optional tags are added only when the string form of their field is not null, and each
		/// is then parsed again as a number.
		/// </summary>
		private void buildDataAcquisitionRequestBody(JalreraMessage jalreraMessage) {
			this.addBerEncodedStringValue(new byte[]{0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
			// actionValue is parsed as decimal and sent as one byte under a four-byte tag ID.
			this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x80, 0x05 }, jalreraMessage.getIntegerFieldValue("actionValue", 10), 1);

            // Checks for presence with the string getter, because the integer getter returns a
            // number even when the field may be absent.
            if (jalreraMessage.getStringFieldValue("timeout") != null) {
			    // timeout is parsed as hexadecimal here, while actionValue above is parsed as
			    // decimal.
			    this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x41 }, jalreraMessage.getIntegerFieldValue("timeout", 16), 1);
            }
            if (jalreraMessage.getStringFieldValue("customerCancel") != null) {
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x42 }, jalreraMessage.getStringFieldValue("customerCancel"));
            }
            if (jalreraMessage.getStringFieldValue("showOnDisplay") != null) {
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x43 }, jalreraMessage.getStringFieldValue("showOnDisplay"));
            }
		}

		/// <summary>
		/// Only userId and commandCode are always sent; every other card option is added only when
		/// its field is present.
		/// </summary>
		private void buildCardInteractionRequestBody(JalreraMessage jalreraMessage) {
			this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
			this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x20 }, jalreraMessage.getStringFieldValue("commandCode"));

            // huntingTime is parsed as decimal and sent as one byte.
            if (jalreraMessage.getStringFieldValue("huntingTime") != null) {
			    this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x80, 0x22 }, jalreraMessage.getIntegerFieldValue("huntingTime", 10), 1);
            }
            if (jalreraMessage.getStringFieldValue("magOptions") != null) {
			    // magOptions is parsed as hexadecimal and sent as one byte; the ICC and
			    // contactless options below are sent as two bytes.
			    this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x80, 0x23 }, jalreraMessage.getIntegerFieldValue("magOptions", 16), 1);
            }
            if (jalreraMessage.getStringFieldValue("iccOption") != null) {
			    this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x80, 0x24 }, jalreraMessage.getIntegerFieldValue("iccOption", 16), 2);
            }
            if (jalreraMessage.getStringFieldValue("ctlsOption") != null) {
			    this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x80, 0x25 }, jalreraMessage.getIntegerFieldValue("ctlsOption", 16), 2);
            }
            // TLVs go into the body in call order, so powerOff (tag …28) appears before lastcmd
            // (…26) and apduCommand (…27).
            if (jalreraMessage.getStringFieldValue("powerOff") != null) {
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x28 }, jalreraMessage.getStringFieldValue("powerOff"));
            }
            if (jalreraMessage.getStringFieldValue("lastcmd") != null) {
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x26 }, jalreraMessage.getStringFieldValue("lastcmd"));
            }
            if (jalreraMessage.getStringFieldValue("apduCommand") != null) {
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x27 }, jalreraMessage.getStringFieldValue("apduCommand"));
            }
            if (jalreraMessage.getStringFieldValue("samSlot") != null) {
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x50 }, jalreraMessage.getStringFieldValue("samSlot"));
            }
		}

        /// <summary>
        /// result is parsed as decimal and written as a 4-byte integer.
        /// </summary>
        private void buildOnCustomizedPaymentStoppedRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedIntegerValue(new byte[] { 0xDF, 0x8E, 0x07 }, jalreraMessage.getIntegerFieldValue("result", 10), 4);
        }

        /// <summary>
        /// Unlike the payment body, terminalId is always encoded here; menuIdentifier is
        /// left-padded with zeros to 16 characters.
        /// </summary>
        private void buildStartMenuRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, jalreraMessage.getStringFieldValue("terminalId"));
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x86, 0x24 }, jalreraMessage.getStringFieldValue("menuIdentifier"), 16);
        }

        /// <summary>
        /// result is carried as ASCII hex under the same result tag used by the connection result
        /// bodies.
        /// </summary>
        private void buildStartAutomaticOperationResultBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x11 }, jalreraMessage.getStringFieldValue("result"));
        }
        private void buildStartSoftwareUpdateRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
        }
        /// <summary>
        /// The data block, a one-byte last-block flag and a 4-byte offset are sent together in each
        /// request.
        /// </summary>
        private void buildDownloadFileDataRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x33 }, jalreraMessage.getStringFieldValue("fileDataBlock"));
            // Both values are parsed as decimal.
            this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x34 }, jalreraMessage.getIntegerFieldValue("lastFileDataBlockFlag", 10), 1);
            this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x3F }, jalreraMessage.getIntegerFieldValue("offset", 10), 4);
        }
        /// <summary>
        /// The tags for a remote server are added only when the update options ask for it; the file
        /// size tag is always last.
        /// </summary>
        private void buildPrepareSoftwareUpdateRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x21 }, jalreraMessage.getStringFieldValue("msgToShow"));
            // updateOptions is parsed as decimal, so 268435456 gives 0x10000000, which hits the
            // 0x30000000 mask and adds the server tags.
            int updateOptions = jalreraMessage.getIntegerFieldValue("updateOptions", 10);
            this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x3E }, updateOptions, 4);
             if ((updateOptions & 0x30000000) != 0) { // Remote TMS
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x4F }, jalreraMessage.getStringFieldValue("tmsIpAddress")); // Server IP
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x5F }, jalreraMessage.getStringFieldValue("tmsIpPort")); // Server Port
			// tmsConnOpt is parsed as decimal, so bit 0x4000 means the value 16384.
			int tmsConnOpt = jalreraMessage.getIntegerFieldValue("tmsConnOpt", 10);
			this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x39 }, tmsConnOpt, 2); // Server Connection Type
			// The 0x4000 bit is checked first, so a value with both 0x4000 and 0x8000 set takes
			// the TLS branch and can add the certificate tag.
			if ((tmsConnOpt & 0x4000) != 0) { // TCP/TLS
				logger.debug("Remote TMS Sw Update on TCP/IP + SSL protocol");
				// Read with a fallback of -1; the certificate tag is written only when the result
				// is zero or more.
				int tlsCert = jalreraMessage.getIntegerFieldValue("tmsTlsCert", 10, -1);
				if (tlsCert >= 0) {
					this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x27 }, tlsCert, 2); // Node TLS Certificate
				}
			}
			else if ((tmsConnOpt & 0x8000) != 0) { // TCP
				// The plain TCP branch and the branch for other values only log; they add no tags.
				logger.debug("Remote TMS Sw Update on TCP/IP protocol");
			}
			else {
				logger.debug("tmsConnOpt value on UNDEFINED value ["+tmsConnOpt+"]");
			}
            }
            // Written for every update request, whether or not the server tags were added.
            this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x32 }, jalreraMessage.getIntegerFieldValue("updateFileSize", 10), 4);
        }

        /// <summary>
        /// Sends userId, terminalId and an operation type padded to 2 characters.
        /// </summary>
        private void buildTotalsRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, jalreraMessage.getStringFieldValue("terminalId"));
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x86, 0x1F }, jalreraMessage.getStringFieldValue("optype"), 2);
        }

        /// <summary>
        /// Produces no TLVs, so the frame carries a zero body length.
        /// </summary>
        private void buildGetLastResultRequestBody(JalreraMessage jalreraMessage) {
        }

        /// <summary>
        /// The reversal always carries userId, terminalId and transactionId; the field47 and
        /// field48 data are added only when non-empty.
        /// </summary>
        private void buildReversalRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, jalreraMessage.getStringFieldValue("terminalId"));
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x17 }, jalreraMessage.getStringFieldValue("transactionId"));

            string field47 = jalreraMessage.getStringFieldValue("field47");
			if (!string.IsNullOrEmpty(field47)) {
            	this.addBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x04 }, field47);
			}

			string field48 = jalreraMessage.getStringFieldValue("field48");
			if (!string.IsNullOrEmpty(field48)) {
				this.addBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x07 }, field48);
			}

            // Compares string values; only the exact text "1" adds the last-command result and the
            // nested block of reactive parameters.
            if (jalreraMessage.getStringFieldValue("mode") == "1") {
                // The reactive parameters are encoded into their own buffer so they can become the
                // value of one constructed TLV.
                CLBuffer reactiveParametersBuffer = new CLBuffer();
                byte[] reactiveParametersTagId = { 0xBF, 0x86, 0x90, 0x02 };
                /* LAST COMMAND RESULT */
                this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x86, 0x56 }, "0", 2);
                // "01000000" is already longer than 4 characters, so the filler adds nothing; the
                // "0" on the line above is padded to "00".
                this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x86, 0x64 }, "01000000", 4);
                // Fills reactiveParametersBuffer with the card, amount and authorization TLVs.
                buildReactiveParametersTag(reactiveParametersTagId, reactiveParametersBuffer, jalreraMessage);
                // Wraps the inner TLVs under BF869002 and appends that single TLV to the body
                // after the last-command tags.
                this.berTlv.append(this.berBuffer, new TlvDataObject(reactiveParametersTagId, reactiveParametersBuffer.getDataBuffer()));
            }
        }

        /// <summary>
        /// The session close carries only the user and terminal identifiers.
        /// </summary>
        private void buildCloseSessionRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, jalreraMessage.getStringFieldValue("terminalId"));
        }

        /// <summary>
        /// The amount and cashback are left-padded to 12 characters and the currency to 4. The
        /// bitmap, additional data and terminal ID are optional.
        /// </summary>
        private void buildPaymentRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x17 }, jalreraMessage.getStringFieldValue("transactionId"));
            // A null or empty bitmap leaves tag 9F8618 out.
            string bitmap = jalreraMessage.getStringFieldValue("technologyBitmap");
			if (!String.IsNullOrEmpty(bitmap)) {
            	this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x18 }, bitmap);
			}
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x02 }, jalreraMessage.getStringFieldValue("amount"), 12);
		   // cashbackAmount is always encoded, so the field must be present; its Length is read
		   // for padding.
		   this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x86, 0x35 }, jalreraMessage.getStringFieldValue("cashbackAmount"), 12);
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x5F, 0x2A }, jalreraMessage.getStringFieldValue("currency"), 4);
            // Each additional-data block is added only when it is non-null and non-empty.
            string field47AddData = jalreraMessage.getStringFieldValue("field47AddData");
            if (!String.IsNullOrEmpty(field47AddData)) {
               	this.addBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x04 }, field47AddData);
               }

            string field48AddData = jalreraMessage.getStringFieldValue("field48AddData");
			if (!string.IsNullOrEmpty(field48AddData)) {
				this.addBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x07 }, field48AddData);
			}

            /* Macchina e tipo di richiesta supportano l'uso del TerminalID */
			string terminalId = jalreraMessage.getStringFieldValue("terminalId");
			// Like the refund and pre-authorization bodies, this skips the tag only for the empty
			// string.
			if (terminalId != "") {
				this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, terminalId);
			}
        }

        /// <summary>
        /// Produces no TLVs, so the status request is a header-only frame with a zero body length.
        /// </summary>
        private void buildGetStatusRequestBody(JalreraMessage jalreraMessage) {
        }
        /// <summary>
        /// Builds the GT request: identifiers, an optional index, two nested connection blocks,
        /// personalization bitmaps and an optional personalization ID.
        /// </summary>
        private void buildPrimoDllRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x01 }, jalreraMessage.getStringFieldValue("terminalId"));
            // gtId is left-padded with zeros to 6 characters.
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0xDF, 0x11 }, jalreraMessage.getStringFieldValue("gtId"), 6);
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x23 }, jalreraMessage.getStringFieldValue("dllType"));
            // gtIndex is parsed as decimal and logged before the range check.
            int gtIndex = jalreraMessage.getIntegerFieldValue("gtIndex", 10);
            logger.info("GTINDEX TO POS: "+gtIndex);
            // Only indexes 1 to 5 are sent; 0, negative values and values of 6 or more leave tag
            // 9F811F out.
            if (gtIndex > 0 && gtIndex < 6) {
            this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x81, 0x1F }, gtIndex, 1);
            }
            // Both nested blocks, FF05 and FF06, are filled by the same method from the same host
            // fields, so their contents are identical.
            CLBuffer connectionParametersBuffer = new CLBuffer();
            byte[] connectionParametersTag1Id = { 0xFF, 0x05 };
            this.buildConnectionParametersTag(connectionParametersTag1Id, connectionParametersBuffer, jalreraMessage); 
            this.berTlv.append(this.berBuffer, new TlvDataObject(connectionParametersTag1Id, connectionParametersBuffer.getDataBuffer()));
            CLBuffer connectionParametersBuffer2 = new CLBuffer();
            byte[] connectionParametersTag2Id = { 0xFF, 0x06 };
            this.buildConnectionParametersTag(connectionParametersTag2Id, connectionParametersBuffer2, jalreraMessage);
            this.berTlv.append(this.berBuffer, new TlvDataObject(connectionParametersTag2Id, connectionParametersBuffer2.getDataBuffer()));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x82, 0x05 }, jalreraMessage.getStringFieldValue("bitmapPersonalizzazione2"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x12 }, jalreraMessage.getStringFieldValue("flagsTid"));
            string personalizationId = jalreraMessage.getStringFieldValue("personalizationId");
			// personalizationId is encoded only when it has exactly 3 characters.
			if (personalizationId != null && personalizationId.Length == 3) {
				this.addBerEncodedStringValue(new byte[] { 0x9F, 0x82, 0x0A }, personalizationId);
			}
        }

        /// <summary>
        /// Writes into tagBuffer instead of berBuffer; the caller wraps the result in the
        /// constructed tag.
        /// </summary>
        private void buildReactiveParametersTag(byte[] tagId, CLBuffer tagBuffer, JalreraMessage jalreraMessage) {
            
            // The card PAN is sent as ASCII hex without padding.
            this.addBerEncodedAsciiHexValue(new byte[] { 0x5A }, jalreraMessage.getStringFieldValue("cardPAN"), tagBuffer);
            
            // The amount and STAN are left-padded to 12 and 6 characters, and AIIC is left-padded
            // to 11.
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x01 }, jalreraMessage.getStringFieldValue("AIIC"), 11, tagBuffer);
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x02 }, jalreraMessage.getStringFieldValue("amount"), 12, tagBuffer);
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x41 }, jalreraMessage.getStringFieldValue("stan"), 6, tagBuffer);
            // The authorization code, date, time and pre-authorization code are sent as plain
            // string bytes.
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x81, 0x01 }, jalreraMessage.getStringFieldValue("autCode"), tagBuffer);
            this.addBerEncodedStringValue(new byte[] { 0x9A }, jalreraMessage.getStringFieldValue("date"), tagBuffer);
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x21 }, jalreraMessage.getStringFieldValue("time"), tagBuffer);
            this.addBerEncodedStringValue(new byte[] { 0xDF, 0x4F }, jalreraMessage.getStringFieldValue("preAuthCode"), tagBuffer);
        }

        /// <summary>
        /// Writes the host address, connection type, network parameters and an optional TLS
        /// certificate into tagBuffer.
        /// </summary>
        private void buildConnectionParametersTag(byte[] tagId, CLBuffer tagBuffer, JalreraMessage jalreraMessage) {
			
			// Address and port share one fixed 20-character field. An 8-character host is padded
			// with 7 blanks to 15, a 4-character port makes 19, and one more blank makes 20.
			// Longer values are not cut.
			string ipAddress = jalreraMessage.getStringFieldValue("hostIpAddress");
			ipAddress = this.fillStringWithBlanks(ipAddress, 15);
			ipAddress += jalreraMessage.getStringFieldValue("hostIpPort");
			ipAddress = this.fillStringWithBlanks(ipAddress, 20);
			
            this.addBerEncodedStringValue(new byte[] { 0xDF, 0x56 }, ipAddress, tagBuffer);

            this.addBerEncodedAsciiHexValue(new byte[] { 0xDF, 0x2A }, jalreraMessage.getStringFieldValue("tipoConnessione"), tagBuffer);

            this.addBerEncodedAsciiHexValue(new byte[] { 0xDF, 0x53 }, jalreraMessage.getStringFieldValue("parametriRete"), tagBuffer);

            // Read with a fallback of -1; the certificate ID is added as two bytes only when it is
            // zero or more.
            int tlsCertificateId = jalreraMessage.getIntegerFieldValue("tlsCertificateId", 10, -1);
            if (tlsCertificateId >= 0) {
                this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x27 }, tlsCertificateId, 2, tagBuffer);
            }
        }

        /// <summary>
        /// Result bodies for disconnect, send and receive carry no userId, unlike the connection
        /// result.
        /// </summary>
        private void buildDisconnectResultBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x11 }, jalreraMessage.getStringFieldValue("result"));
        }

        /// <summary>
        /// The received data comes before the result, both as ASCII hex.
        /// </summary>
        private void buildReceiveDataResultBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x20 }, jalreraMessage.getStringFieldValue("receivedData"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x11 }, jalreraMessage.getStringFieldValue("result"));
        }

        private void buildSendDataResultBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x11 }, jalreraMessage.getStringFieldValue("result"));
        }

        /// <summary>
        /// The reboot mask is left-padded with zeros to 4 characters.
        /// </summary>
        private void buildRebootRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValueWithFiller(new byte[] { 0x9F, 0x86, 0x63 }, jalreraMessage.getStringFieldValue("mask"), 4);
        }

        /// <summary>
        /// The lock/startup request carries only the userId TLV.
        /// </summary>
        private void buildAuthenticationRequestBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
        }

        /// <summary>
        /// Carries userId and result, in that order.
        /// </summary>
        private void buildConnectionResultBody(JalreraMessage jalreraMessage) {
            this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x10 }, jalreraMessage.getStringFieldValue("userId"));
            this.addBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x11 }, jalreraMessage.getStringFieldValue("result"));
        }

        /// <summary>
        /// Encodes the text through Utility.stringToByteArray and appends one TLV to the given
        /// buffer, either the body or a nested buffer.
        /// </summary>
        private void addBerEncodedStringValue(byte[] tagId, string stringValue, CLBuffer destinationBuffer) {
            this.berTlv.append(destinationBuffer, new TlvDataObject(tagId, Utility.stringToByteArray(stringValue)));
        }

        /// <summary>
        /// Overload that writes to the message body.
        /// </summary>
        private void addBerEncodedStringValue(byte[] tagId, string stringValue) {
            this.addBerEncodedStringValue(tagId, stringValue, this.berBuffer);
        }

        /// <summary>
        /// length fixes the value's byte width, so the same number can be sent as 1, 2 or 4 bytes
        /// depending on the tag.
        /// </summary>
        private void addBerEncodedIntegerValue(byte[] tagId, int integerValue, int length, CLBuffer destinationBuffer) {
            this.berTlv.append(destinationBuffer, new TlvDataObject(tagId, Utility.buildByteArrayFromNumericValue(integerValue, length)));
        }

        /// <summary>
        /// Same as the overload above, writing directly into berBuffer.
        /// </summary>
        private void addBerEncodedIntegerValue(byte[] tagId, int integerValue, int length) {
            this.berTlv.append(this.berBuffer, new TlvDataObject(tagId, Utility.buildByteArrayFromNumericValue(integerValue, length)));
        }

        /// <summary>
        /// Converts the text with Utility.buildByteArrayFromAsciiHexValue before wrapping it in a
        /// TLV.
        /// </summary>
        private void addBerEncodedAsciiHexValue(byte[] tagId, string asciiHexValue, CLBuffer destinationBuffer) {
            this.berTlv.append(destinationBuffer, new TlvDataObject(tagId, Utility.buildByteArrayFromAsciiHexValue(asciiHexValue)));
        }

        private void addBerEncodedAsciiHexValue(byte[] tagId, string asciiHexValue) {
            this.addBerEncodedAsciiHexValue(tagId, asciiHexValue, this.berBuffer);
        }

        /// <summary>
        /// Left-pads with '0' up to length characters. "1500" with length 12 becomes
        /// "000000001500". asciiHexValue must not be null, because its Length is read.
        /// </summary>
        private void addBerEncodedAsciiHexValueWithFiller(byte[] tagId, string asciiHexValue, int length, CLBuffer destinationBuffer) {
            string value = "";
            // When the input is already length characters or longer the loop does not run, and the
            // value is passed on unchanged and not truncated.
            for (int i = asciiHexValue.Length; i < length; i++) {
                value += "0";
            }
            value += asciiHexValue;
            this.addBerEncodedAsciiHexValue(tagId, value, destinationBuffer);
        }

        /// <summary>
        /// Overload that writes the padded value into the message body.
        /// </summary>
        private void addBerEncodedAsciiHexValueWithFiller(byte[] tagId, string asciiHexValue, int length) {
            this.addBerEncodedAsciiHexValueWithFiller(tagId, asciiHexValue, length, this.berBuffer);
        }

        /// <summary>
        /// ETX must be appended before the CRC, because appendCrc32ToBuffer expects it to be the
        /// last byte.
        /// </summary>
        private void appendTail() {
            this.appendIntegerValueToBuffer(ETX, 1);
            this.appendCrc32ToBuffer();
        }

        /// <summary>
        /// Checksums the frame without its first byte (STX) and last byte (ETX), then appends the
        /// CRC after ETX.
        /// </summary>
        private void appendCrc32ToBuffer() {
            // For a 30-byte frame ending in ETX, 28 bytes are copied, from index 1 to index 28.
            int crcLength = this.buffer.getDataBuffer().Length - 2;
            byte[] crcBytesArray = new byte[crcLength];
            Array.Copy(this.buffer.getDataBuffer(), 1, crcBytesArray, 0, crcLength);
            this.buffer.appendDataBlock(Crc32.calculate(crcBytesArray));
        }

        /// <summary>
        /// Writes the length of the encoded body as a MESSAGE_BODY_LENGTH_SIZE-byte integer.
        /// </summary>
        private void appendSize() {
            this.appendIntegerValueToBuffer(
                    this.berBuffer.getDataBuffer().Length,
                    MESSAGE_BODY_LENGTH_SIZE
            );
        }

        /// <summary>
        /// Header order: STX, 2-byte type (parsed as hex), version byte, 1-byte counter (parsed as
        /// hex), device ID bytes, dongle serial text.
        /// </summary>
        private void appendHeader(JalreraMessage jalreraMessage) {
            this.appendIntegerValueToBuffer(STX, 1);
            this.appendIntegerValueToBuffer(
                    jalreraMessage.getIntegerFieldValue("messageType", 16),
                    JalreraMessageBuilder.MESSAGE_TYPE_SIZE
            );
            this.appendIntegerValueToBuffer(PROTOCOL_VERSION, 1);
            this.appendIntegerValueToBuffer(
                    jalreraMessage.getIntegerFieldValue("messageCounter", 16),
                    JalreraMessageBuilder.MESSAGE_COUNTER_SIZE
            );
            // The mobile device ID is written as ASCII hex with no length prefix or padding, so
            // its width follows the field's length.
            this.appendAsciiHexValueToBuffer(
                    jalreraMessage.getStringFieldValue("mobileDeviceId")
            );
            // The dongle serial is appended as raw string bytes, right before the body length
            // field.
            this.appendStringValueToBuffer(jalreraMessage.getStringFieldValue("dongleSerialNumber"));
        }

        /// <summary>
        /// Writes directly into the frame buffer, not into berBuffer.
        /// </summary>
        private void appendStringValueToBuffer(string stringValue) {
            this.buffer.appendDataBlock(Utility.stringToByteArray(stringValue));
        }

        /// <summary>
        /// Header helper that converts ASCII hex into frame bytes.
        /// </summary>
        private void appendAsciiHexValueToBuffer(string asciiHexValue) {

            byte[] dataBlock = Utility.buildByteArrayFromAsciiHexValue(asciiHexValue);

            buffer.appendDataBlock(dataBlock);

        }

        /// <summary>
        /// Header helper that writes a number with a fixed byte width into the frame.
        /// </summary>
        private void appendIntegerValueToBuffer(int numericValue, int length) {

            byte[] dataBlock = Utility.buildByteArrayFromNumericValue(numericValue, length);

            buffer.appendDataBlock(dataBlock);

        }

		/// <summary>
		/// Right-pads with spaces up to filledLength; longer strings are returned unchanged.
		/// </summary>
		private string fillStringWithBlanks(string stringToFill, int filledLength) {
            for (int i = stringToFill.Length; i < filledLength; i++) {
				stringToFill += " ";
            }
			return stringToFill;
        }
		
		/// <summary>
		/// The SSID and password are added when either bit 0x8000 or bit 0x4000 is set; the five
		/// static-network tags are added only with 0x4000.
		/// </summary>
		private void buildPosWifiOpRequestBody(JalreraMessage jalreraMessage) {
            // wifiConnOpt is parsed as hexadecimal, unlike tmsConnOpt, which is parsed as decimal.
            // "4000" gives 0x4000, which produces all eight TLVs.
            int wifiConnOpt = jalreraMessage.getIntegerFieldValue("wifiConnOpt", 16);
			this.addBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x2A }, wifiConnOpt, 2);
			if (((wifiConnOpt & 0x8000) != 0) || ((wifiConnOpt & 0x4000) != 0)) { // se richiesto impostazione del WiFi come client 
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x1E }, jalreraMessage.getStringFieldValue("wifiSSID"));
                this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x6E }, jalreraMessage.getStringFieldValue("wifiPwd"));
                if ((wifiConnOpt & 0x4000) != 0) { // se richiesto impostazione modo statico
				    this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x2B }, jalreraMessage.getStringFieldValue("wifiStaticIp"));
                    this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x2C }, jalreraMessage.getStringFieldValue("wifiGtw"));
                    this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x2D }, jalreraMessage.getStringFieldValue("wifiGtwBkp"));
                    this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x2E }, jalreraMessage.getStringFieldValue("wifiSubnetMask"));
                    this.addBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x2F }, jalreraMessage.getStringFieldValue("wifiPrimaryDNS"));
                }
            }
		}

		/// <summary>
		/// Chooses the smallest width from 1 to 4 bytes for value. 0x9F8610 is below 0x1000000, so
		/// it gets 3 bytes. Values of 0x1000000 or more get 4 bytes.
		/// </summary>
		public byte[] getArray(long value) {
            int arraySize = 4;
            // A negative value also passes this check and becomes a single byte holding its low 8
            // bits.
            if (value < 0x100) { // 1 byte;
                arraySize = 1;
            }
            else if (value < 0x10000) { // 2 bytes;
                arraySize = 2;
            }
            else if (value < 0x1000000) { // 3 bytes;
                arraySize = 3;
            }
            // For values over 32 bits only the low 4 bytes are kept.
            return unsignedToByteArray(value, arraySize);
        }

        /// <summary>
        /// Unsigned numeric to byte array conversion. Big Endian.
        /// </summary>
        /// <returns>The "length" bytes representation</returns>
        private static byte[] unsignedToByteArray(long value, int length) {
            byte[] bytes = new byte[length];
            Utility.ArrayFill(bytes, (Byte)0);
            // Fills from the last index backwards. 0x9F8610 with length 3 gives index 2 = 0x10,
            // index 1 = 0x86, index 0 = 0x9F. A larger length leaves leading zero bytes.
            for (int i = length - 1; i >= 0; i--) {
                bytes[i] = (byte)(value & 0xFF);
                value >>= 8;
            }
            return bytes;
        }
		
		/// <summary>
		/// Builds one file-transfer packet: name, type, size, optional owner, data, last-packet
		/// flag, offset and fast-mode flag.
		/// </summary>
		private void buildSendFileRequestBody(JalreraMessage jalreraMessage) {
			this.addBerEncodedStringValue(new byte[] {0x9F, 0x86, 0x10}, jalreraMessage.getStringFieldValue("userId"));
			// From here the tag ids are the MposTag values, converted by getArray. The bytes
			// match what the literal byte arrays would give, so each tag keeps its full width.
			this.addBerEncodedStringValue( getArray((long)MposTag.FILE_NAME_TAG), jalreraMessage.getStringFieldValue("fileName"));
			// fileType is parsed as hexadecimal and sent as one byte; fileSize is parsed as
			// decimal and sent as four bytes.
			this.addBerEncodedIntegerValue( getArray((long)MposTag.FILE_TYPE_TAG), jalreraMessage.getIntegerFieldValue("fileType", 16), 1);
			this.addBerEncodedIntegerValue( getArray((long)MposTag.FILE_SIZE_TAG), jalreraMessage.getIntegerFieldValue("fileSize", 10), 4);
			string fileOwner = jalreraMessage.getStringFieldValue("fileOwner");
			// The owner tag is skipped when the field is null or empty.
			if (fileOwner != null && fileOwner.Length > 0) {
				this.addBerEncodedStringValue( getArray((long)MposTag.FILE_OWNER_TAG), fileOwner);
			}
			this.addBerEncodedAsciiHexValue( getArray((long)MposTag.FILE_DATA_TAG), jalreraMessage.getStringFieldValue("fileData"));
			this.addBerEncodedIntegerValue(getArray((long)MposTag.FILE_LAST_PACKET_TAG), jalreraMessage.getIntegerFieldValue("lastPacket", 10), 1);
			this.addBerEncodedIntegerValue(getArray((long)MposTag.FILE_DATA_OFFSET), jalreraMessage.getIntegerFieldValue("fileOffset", 10), 4);
			
			// The fast-mode flag is parsed as decimal and sent as one byte after the offset.
			this.addBerEncodedIntegerValue( getArray((long)MposTag.FILE_FAST_MODE_TAG), jalreraMessage.getIntegerFieldValue("fastMode", 10), 1);
		}
		
		/// <summary>
		/// Initialized with the instance, so it is ready before any build call; it is used by the
		/// GT and software-update bodies.
		/// </summary>
		private readonly Logger logger = new Logger("JalreraMessageBuilder");

    }
}
