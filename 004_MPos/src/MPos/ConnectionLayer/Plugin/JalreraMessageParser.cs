/*
 * Reassembles framed messages from an incoming byte stream and turns each one into a
 * JalreraMessage of named fields. Callers append chunks with addData, poll isMessagePresent, and
 * call parse only after it returns true. isMessagePresent drops leading bytes until a plausible
 * frame start is found and checks that a whole frame is buffered. parse reads fixed header fields,
 * decodes the body as BER-TLV into a field that every tag lookup reads, picks a body parser from
 * the two-byte message type, and then removes the frame from the buffer. Most body parsers map
 * fixed tags to field names as hex text, plain text or integers, and many finish with
 * parseReceipt.
 */
using MPos.ConnectionLayer.Ber;
using MPos.ConnectionLayer.Common;
using MobilePosAdapter;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MPos.ConnectionLayer.Plugin
{
    /// <summary>
    /// An instance keeps the byte buffer and the last decoded body between calls, so one instance
    /// serves one byte stream, and lookups only see the message most recently passed to parse.
    /// </summary>
    public class JalreraMessageParser
    {
        private Logger logger = new Logger("JalreraMessageParser");
        /// <summary>
        /// Holds bytes appended by addData until they form complete frames. Frames are always taken
        /// from the front, and any leftover bytes stay here for the next call.
        /// </summary>
        private CLBuffer buffer = new CLBuffer();
        private BerTlv berTlv;
        /// <summary>
        /// Top-level TLV objects of the body currently being parsed. parse replaces this for each
        /// message, and every helper that takes only a tag id searches this array.
        /// </summary>
        private TlvDataObject[] berTlvDataObjects;

        private BerTlv AcqStructTlv;
        /// <summary>
        /// Children of the per-acquirer template for the acquirer currently being read in a totals
        /// result. It is overwritten on each loop pass.
        /// </summary>
        private TlvDataObject[] AcqStructObjects;

        /// <summary>
        /// Header layout as read here: byte 0 is 0x02, bytes 1-2 are the message type, byte 3 is
        /// 0x01, byte 4 is the counter, bytes 21-28 are the serial number and bytes 29-32 are the
        /// body length. That makes the header 33 bytes, and the body starts at offset 33.
        /// </summary>
        private static readonly int HEADER_SIZE = 33;
        /// <summary>
        /// Bytes after the body. They count toward the frame size and are removed with the frame,
        /// but nothing here reads them.
        /// </summary>
        private static readonly int TAIL_SIZE = 5;

        /// <summary>
        /// Returns true only when a complete frame sits at the very start of the buffer. It may
        /// discard bytes from the front while it resynchronises, so calling it changes the buffer
        /// even when it returns false.
        /// </summary>
        public bool isMessagePresent()
        {
            while (true)
            {
                // Runs again on every pass, so after a single byte is dropped below, the buffer is
                // realigned to the next 0x02 ... 0x01 start pattern before the length is read
                // again.
                filterSpuriousExtraBytes();

                byte[] rawBuffer = buffer.getDataBuffer();

                int currentBufferLength = rawBuffer.Length;

                // The length field ends at offset 32, so at least 34 bytes are needed before a
                // length can be read. With 33 or fewer bytes the method returns false and keeps
                // the bytes.
                if (currentBufferLength > HEADER_SIZE)
                {
                    int bodyLength = parseBodyLengthFromRawMessage(rawBuffer);

                    // The upper bound keeps calculateMessageSize from overflowing. A body length
                    // of int.MaxValue - 38 gives exactly int.MaxValue, and anything larger would
                    // wrap to a negative size.
                    if (bodyLength < 0 || bodyLength > int.MaxValue - HEADER_SIZE - TAIL_SIZE)
                    {
                        // not a valid frame start: drop the first byte and resynchronise
                        buffer.setDataBlockPointer(1);
                        buffer.deleteBefore();
                        continue;
                    }

                    // For example, a body length of 100 gives 33 + 100 + 5 = 138 bytes for the
                    // whole frame.
                    int expectedMessageLength = calculateMessageSize(bodyLength);

                    // Extra bytes beyond the frame are allowed. They belong to the next frame and
                    // are kept by parse.
                    if (currentBufferLength >= expectedMessageLength)
                    {
                        return true;
                    }
                }

                // Reached when fewer than 34 bytes are buffered or when the frame is still
                // incomplete. Nothing is consumed in either case, so a later addData can complete
                // the frame.
                return false;
            }
        }

        /// <summary>
        /// Bytes are only stored here. Framing and resynchronisation happen later, in
        /// isMessagePresent.
        /// </summary>
        public void addData(byte[] rawMessage)
        {
            buffer.appendDataBlock(rawMessage);
        }

        /// <summary>
        /// Assumes the buffer starts with a complete frame, as left by a true result from
        /// isMessagePresent, because this method checks neither the start bytes nor the length. It
        /// fills header fields, decodes the body, adds type-specific fields, and then consumes
        /// exactly that one frame.
        /// </summary>
        public JalreraMessage parse()
        {
            logger.debug($">>>  parse()");

            byte[] rawBuffer;
            JalreraMessage jalreraMessage;
            int messageBodyLength;
            int messageType;

            // This snapshot is used for every header and body read below. The buffer itself is
            // only changed at the end, after all fields are read.
            rawBuffer = buffer.getDataBuffer();

            jalreraMessage = new JalreraMessage();

            // The length is read a second time here because it decides both how much body to
            // decode and how many bytes to remove at the end.
            messageBodyLength = parseBodyLengthFromRawMessage(rawBuffer);

            // Bytes 1-2 of the header are stored as a base-16 numeric string. The same bytes are
            // read again below as an integer for the switch.
            jalreraMessage.addStringFieldValue("messageType", parseNumericFieldToStringValue(copyRawField(rawBuffer, 1, 2), 16));
            jalreraMessage.addStringFieldValue("messageCounter", parseNumericFieldToStringValue(copyRawField(rawBuffer, 4, 1), 16));
            jalreraMessage.addStringFieldValue("posSerialNumber", parseStringFieldValue(copyRawField(rawBuffer, 21, 8)));
            jalreraMessage.addStringFieldValue("terminalSerialNumber", parseStringFieldValue(copyRawField(rawBuffer, 21, 8)));

            // The body starts right after the 33-byte header and is exactly as long as the length
            // field says, so the 5 tail bytes are not passed to the decoder.
            byte[] bodyPayload = copyRawField(rawBuffer, HEADER_SIZE, messageBodyLength);

            berTlv = new BerTlv();

            // This has to happen before the switch, because every body parser and the action code
            // lookup search berTlvDataObjects.
            berTlvDataObjects = berTlv.parse(bodyPayload);

            messageType = parseNumericFieldToIntegerValue(copyRawField(rawBuffer, 1, 2));

            logger.debug($"parseNumericFieldToIntegerValue(copyRawField(rawMessage, 1, 2))  -->  {messageType.ToString()}");

            // The action code is read for every message type. A missing tag gives an empty array,
            // so the field is only added when the tag is present.
            var actionCode = parseBerEncodedByteArrayValue(new byte[] { 0x9f, 0x86, 0x69 });
            if (actionCode != null && actionCode.Length > 0)
            {
                jalreraMessage.addStringFieldValue("actionCode", parseNumericFieldToStringValue(actionCode, 16));
            }

            logger.debug($"messageType  ==  {messageType.ToString()}");

            // A type that matches none of these cases still returns a message with the header
            // fields and, if present, actionCode, and its frame is still removed below.
            switch (messageType)
            {
                case 0x000A:
                    parseConnectionRequestBody(jalreraMessage);
                    break;

                case 0x000B:
                    parseSendDataRequestBody(jalreraMessage);
                    break;

                case 0x000C:
                    parseReceiveDataRequestBody(jalreraMessage);
                    break;

                case 0x000D:
                    parseDisconnectRequestBody(jalreraMessage);
                    break;

                case 0x8003:
                    parsePrimoDllResultBody(jalreraMessage);
                    break;

                case 0x800E:
                    parseGetStatusResultBody(jalreraMessage);
                    break;

                case 0x8005:
                    parsePaymentResultBody(jalreraMessage);
                    break;

                case 0x8007:
                    parseReversalResultBody(jalreraMessage);
                    break;

                case 0x8011:
                    // Totals results carry one nested template per acquirer, so they are handled
                    // in two steps: first the top-level totals, then one struct per acquirer.
                    var nAcquirer = 0;
                    parseTotalsResultBody(jalreraMessage);

                    // acquirerNumber was stored as hex text by parseTotalsResultBody and is read
                    // back here in base 10. A count of 0 skips the loop, so no acquirer structs
                    // are added.
                    nAcquirer = jalreraMessage.getIntegerFieldValue("acquirerNumber", 10);
                    for (var i = 0; i < nAcquirer; i++)
                    {
                        AcqStructTlv = new BerTlv();
                        // The template tag's last byte is the acquirer index, so acquirers 0 to
                        // n-1 are looked up as BF 86 81 00, BF 86 81 01, and so on. A missing
                        // template gives an empty child array rather than null.
                        AcqStructObjects = findTagChildren(berTlvDataObjects, new byte[] { 0xBF, 0x86, 0x81, (byte)i });
                        // The loop index, as a string, is the key under which this acquirer's
                        // fields are grouped.
                        parseTotalsResultStruct(i.ToString(), jalreraMessage, AcqStructObjects);
                    }
                    break;

                case 0x8004:
                    parseCloseSessionResultBody(jalreraMessage);
                    break;

                case 0x8013:
                    parsePrepareSoftwareUpdateResultBody(jalreraMessage);
                    break;

                case 0x8014:
                    parseDownloadFileDataResultBody(jalreraMessage);
                    break;

                case 0x8015:
                    parseStartSoftwareUpdateResultBody(jalreraMessage);
                    break;

                case 0x0017:
                    parseEndSessionBody(jalreraMessage);
                    break;

                case 0x8012:
                    parseLogUploadBody(jalreraMessage);
                    break;
                
                case 0x8018:
                    parseNotifyErrorBody(jalreraMessage);
                    break;
                
                case 0x8019:
                    parseOfflineOperationsBody(jalreraMessage);
                    break;
                
                case 0x801A:                    
                    parseChipDataBody(jalreraMessage);
                    break;
                
                case 0x8028:
                    parsePreAuthorizationResultBody(jalreraMessage);
                    break;
                
                case 0x8029:
                    parseRefundResultBody(jalreraMessage);
                    break;
                
                case 0x8021:
                    parseDataAcquisition(jalreraMessage);
                    break;
                
                case 0x8022:
                    parseCardInteraction(jalreraMessage);
                    break;
                case 0x8027:
                    parsePosWifiConnection(jalreraMessage);
                    break;
                
                // GENERIC STATUS        
                case 0x0031:
                    parseStatusMessageResultBody(jalreraMessage);
                    break;
                
                case 0x801F:
                case 0x8033:
                    parseSendFileResponse(jalreraMessage);
                    break;
            }

            // Only the frame just parsed is deleted. For example, with 150 bytes buffered and a
            // 138-byte frame, the last 12 bytes stay as the start of the next message.
            buffer.setDataBlockPointer(calculateMessageSize(messageBodyLength));
            buffer.deleteBefore();

            return jalreraMessage;
        }


        #region Parse specific message functions

        /// <summary>
        /// Fills the fields of a refund result from top-level tags. Each absent tag still adds its
        /// field, with whatever the converter returns for an empty value. Afterwards it adds any
        /// receipt rows.
        /// </summary>
        private void parseRefundResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("transactionId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x17 }));
            jalreraMessage.addStringFieldValue("extTrxId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x68 }));
            jalreraMessage.addStringFieldValue("paymentResult", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x1A }));
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("technologyType", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x18 }));
            jalreraMessage.addStringFieldValue("stan", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x41 }));
            jalreraMessage.addStringFieldValue("acquirerId", parseAcquirerIdString());
            jalreraMessage.addStringFieldValue("acquirerName", parseBerEncodedStringValue(new byte[] { 0xDF, 0x38 }));
            jalreraMessage.addStringFieldValue("merchantId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x16 }));
            jalreraMessage.addStringFieldValue("transactionDate", parseBerEncodedAsciiHexValue(new byte[] { 0x9a }));
            jalreraMessage.addStringFieldValue("transactionTime", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x21 }));
            jalreraMessage.addStringFieldValue("amount", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x02 }));
            jalreraMessage.addStringFieldValue("currency", parseBerEncodedAsciiHexValue(new byte[] { 0x5F, 0x2A }));
            jalreraMessage.addStringFieldValue("pan", parseBerEncodedStringValue(new byte[] { 0x5A }));
            jalreraMessage.addStringFieldValue("aid", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x06 }));
            jalreraMessage.addStringFieldValue("addData", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x3F }));

            jalreraMessage.addStringFieldValue("id-online", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x03 }));
            jalreraMessage.addStringFieldValue("receiptDataFields", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x80, 0x07 }));
            parseReceipt(jalreraMessage);
        }
        /// <summary>
        /// Fills the fields of a pre-authorisation result. It matches the refund layout, except
        /// that it also reads the operation type, the pre-authorisation code and the approval code.
        /// </summary>
        private void parsePreAuthorizationResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("transactionId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x17 }));
            jalreraMessage.addStringFieldValue("extTrxId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x68 }));
            jalreraMessage.addStringFieldValue("paymentResult", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x1A }));
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("technologyType", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x18 }));
            jalreraMessage.addStringFieldValue("stan", parseBerEncodedAsciiHexValue(new byte[] {0x9F, 0x41 }));
            jalreraMessage.addStringFieldValue("acquirerId", parseAcquirerIdString());
            jalreraMessage.addStringFieldValue("acquirerName", parseBerEncodedStringValue(new byte[] { 0xDF, 0x38 }));
            jalreraMessage.addStringFieldValue("merchantId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x16 }));
            jalreraMessage.addStringFieldValue("transactionDate", parseBerEncodedAsciiHexValue(new byte[] { 0x9a }));
            jalreraMessage.addStringFieldValue("transactionTime", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x21 }));
            jalreraMessage.addStringFieldValue("amount", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x02 }));

            jalreraMessage.addStringFieldValue("currency", parseBerEncodedAsciiHexValue(new byte[] { 0x5F, 0x2A }));
            jalreraMessage.addStringFieldValue("pan", parseBerEncodedStringValue(new byte[] { 0x5A }));
            jalreraMessage.addStringFieldValue("aid", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x06 }));
            jalreraMessage.addStringFieldValue("optype", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x2f }));
            jalreraMessage.addStringFieldValue("preauth_code", parseBerEncodedStringValue(new byte[] { 0xDF, 0x4F }));
            jalreraMessage.addStringFieldValue("approvalCode", parseBerEncodedStringValue(new byte[] { 0x89 }));
            jalreraMessage.addStringFieldValue("addData", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x3F }));

            jalreraMessage.addStringFieldValue("id-online", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x03 }));
            jalreraMessage.addStringFieldValue("receiptDataFields", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x80, 0x07 }));
            parseReceipt(jalreraMessage);
        }
        /// <summary>
        /// Reads the data acquisition fields. actionValue and result are taken as integers and
        /// stored in base 16, while data and dataFormat are kept as text.
        /// </summary>
        private void parseDataAcquisition(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("data", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x04 }));
            jalreraMessage.addIntegerFieldValue("actionValue", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x80, 0x05 }), 16);
            jalreraMessage.addIntegerFieldValue("result", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x80, 0x06 }), 16);
            jalreraMessage.addStringFieldValue("dataFormat", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x52 }));

            parseReceipt(jalreraMessage);
        }
        /// <summary>
        /// Copies every card interaction tag as text, including the length tags. Only responseAscii
        /// is turned into hex text.
        /// </summary>
        private void parseCardInteraction(JalreraMessage jalreraMessage)
        {
            logger.debug($">>>  parseCardInteraction(JalreraMessage jalreraMessage)");
            jalreraMessage.addStringFieldValue("commandCode", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x20 }));
            jalreraMessage.addStringFieldValue("resultCode", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x29 }));
            jalreraMessage.addStringFieldValue("cardPresent", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x3A }));
            jalreraMessage.addStringFieldValue("track1Lenght", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x3B }));
            jalreraMessage.addStringFieldValue("track1Data", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x3C }));
            jalreraMessage.addStringFieldValue("track2Lenght", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x3D }));
            jalreraMessage.addStringFieldValue("track2Data", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x3E }));
            jalreraMessage.addStringFieldValue("track3Lenght", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x3F }));
            jalreraMessage.addStringFieldValue("track3Data", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x40 }));
            jalreraMessage.addStringFieldValue("iccCardType", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x41 }));
            jalreraMessage.addStringFieldValue("clessCardType", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x42 }));
            jalreraMessage.addStringFieldValue("atrLength", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x43 }));
            jalreraMessage.addStringFieldValue("atr", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x44 }));
            jalreraMessage.addStringFieldValue("response", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x45 }));
            jalreraMessage.addStringFieldValue("cancelledCommand", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x80, 0x46 }));
            jalreraMessage.addStringFieldValue("responseAscii", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x80, 0x47 }));
            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// Chip data, offline operations, notify error and log upload messages carry no fields of
        /// their own here. Only the receipt rows and receiptNumRows are added.
        /// </summary>
        private void parseChipDataBody(JalreraMessage jalreraMessage)
        {
            parseReceipt(jalreraMessage);
        }

        private void parseOfflineOperationsBody(JalreraMessage jalreraMessage)
        {
            parseReceipt(jalreraMessage);
        }

        private void parseNotifyErrorBody(JalreraMessage jalreraMessage)
        {
            parseReceipt(jalreraMessage);
        }

        private void parseLogUploadBody(JalreraMessage jalreraMessage)
        {
            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// Reads the terminal identity, then up to five TID groups. Each group's fields get the
        /// prefix GT followed by the group index, for example GT0terminalID and GT1status.
        /// </summary>
        private void parseEndSessionBody(JalreraMessage jalreraMessage)
        {

            logger.debug($">>>  parseEndSessionBody(JalreraMessage jalreraMessage)");

            TlvDataObject currentTag;

            jalreraMessage.addStringFieldValue("softwareVersion", parseBerEncodedStringValue(new byte[] { 0xDF, 0x05 }));
            jalreraMessage.addStringFieldValue("productCode", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x36 }));
            jalreraMessage.addStringFieldValue("productRelease", parseBerEncodedStringValue(new byte[] { 0x9F, 0x86, 0x37 }));
            jalreraMessage.addStringFieldValue("capabilitiesBitmap", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x3D }));

            // The terminal serial field is trimmed and added only when it is not empty, so a
            // missing tag leaves the field out entirely instead of adding an empty value.
            var matricolaTerminale = parseBerEncodedStringValue(TlvTags.matricolaTerminale.getTagArray());
            if (!string.IsNullOrEmpty(matricolaTerminale))
            {
                matricolaTerminale = matricolaTerminale.Trim();
                jalreraMessage.addStringFieldValue(TlvTags.matricolaTerminale.getFieldName(), matricolaTerminale);
            }
            
            //               0xBF, 0x86, 0x81, 0x0y, y = ordine lista tid

            for (int y = 0; y < 5; y++)
            {
                // Group templates are looked up as BF 86 81 00 to BF 86 81 04. A missing index is
                // skipped, so the indexes that are present can have gaps.
                currentTag = findTag(berTlvDataObjects, new byte[] { 0xBF, 0x86, 0x81, (byte)y });
           
                if( currentTag != null)
                {
                    TlvDataObject[] tlvDataObjects;
                    String fieldName;
                
                    tlvDataObjects = currentTag.getChildrenTlvDataObject();
                    fieldName = "GT" + y.ToString() + "terminalID";
                    jalreraMessage.addStringFieldValue(fieldName, parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] { 0x9f, 0x82, 0x01 }));
                    fieldName = "GT" + y.ToString() + "status";
                    jalreraMessage.addStringFieldValue(fieldName, parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] { 0x9f, 0x82, 0x02 }));
                    fieldName = "GT" + y.ToString() + "TIDAbilitation";
                    jalreraMessage.addStringFieldValue(fieldName, parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] { 0x9f, 0x86, 0x26 }));
                    fieldName = "GT" + y.ToString() + "id";
                    // The group id is built as an integer from the raw DF 11 bytes and stored in
                    // base 16.
                    jalreraMessage.addIntegerFieldValue(fieldName, Utility.buildIntegerValueFromByteArray(findTagValue(tlvDataObjects, new byte[] { 0xDF, 0x11 })), 16);

                  
                    // The currency is looked up among the group's children, not at the top level.
                    // It is added only when it is not empty, and its first character is dropped,
                    // so a four-character value like 0978 becomes 978.
                    var strCurrency = parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] {0x5f, 0x2A });
                    logger.debug($"parseBerEncodedAsciiHexValue(new byte [] {{ (byte)0x5F, (byte)0x2A, }})  -->  {strCurrency}");
                    if ( strCurrency!= null && strCurrency.Length > 0)
                    {
                        fieldName = "GT" + y.ToString() + "currency";
                        jalreraMessage.addStringFieldValue(fieldName, strCurrency.Substring(1));
                    }

                    // Country code gets the same treatment as currency: it is read from the
                    // group's children, added only when it is not empty, and its first character
                    // is dropped.
                    var strCountryCode = parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] {0x9F, 0x1A });
                    logger.debug($"parseBerEncodedAsciiHexValue(new byte [] {{ (byte)0x9F, (byte)0x1A, }})  -->  {strCountryCode}");
                    if ( strCountryCode!= null && strCountryCode.Length > 0)
                    {
                        fieldName = "GT" + y.ToString() + "countryCode";
                        jalreraMessage.addStringFieldValue(fieldName, strCountryCode.Substring(1));
                    }
                }
            }
      
        }

        /// <summary>
        /// Start update, download file data and prepare update results each carry only the result
        /// tag 9F 86 11, stored as hex text.
        /// </summary>
        private void parseStartSoftwareUpdateResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
        }

        private void parseDownloadFileDataResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
        }

        private void parsePrepareSoftwareUpdateResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
        }

        /// <summary>
        /// Adds the session close result and totals outcome, then the remote and local totals as
        /// base-10 integers, then any receipt rows.
        /// </summary>
        private void parseCloseSessionResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("totalsResult", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x14 }));
            jalreraMessage.addIntegerFieldValue("totalsRemote", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x15 }), 10);
            jalreraMessage.addIntegerFieldValue("totalsLocal", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x16 }), 10);
            parseReceipt(jalreraMessage);
        }


        /// <summary>
        /// Adds the top-level fields of a totals result, including acquirerNumber. After this
        /// returns, parse reads that field to decide how many per-acquirer structs to decode.
        /// </summary>
        private void parseTotalsResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("totalsType", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x1F }));
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));

            jalreraMessage.addStringFieldValue("transactionDate", parseBerEncodedAsciiHexValue(new byte[] { 0x9a }));
            jalreraMessage.addStringFieldValue("transactionTime", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x21 }));

            jalreraMessage.addStringFieldValue("totalsResult", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x14 }));
            jalreraMessage.addIntegerFieldValue("totalsRemote", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x15 }), 10);
            jalreraMessage.addIntegerFieldValue("totalsLocal", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x16 }), 10);

            // This value drives the acquirer loop in parse, so changing how it is stored here
            // changes how many acquirers are read.
            jalreraMessage.addStringFieldValue("acquirerNumber", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x49 }));

            jalreraMessage.addStringFieldValue("globalTotal", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x19 }));
            jalreraMessage.addStringFieldValue("globalTotalSig", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x57 }));
            jalreraMessage.addStringFieldValue("globalTotalNotify", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x48 }));
            jalreraMessage.addStringFieldValue("globalTotalNotifySig", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x58 }));

            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// Collects one acquirer's totals into a list keyed by field name, looking each tag up only
        /// among that acquirer's template children. It then attaches the list to the message under
        /// the given index.
        /// </summary>
        private void parseTotalsResultStruct(string index, JalreraMessage jalreraMessage, TlvDataObject[] AcqStructObjects)
        {
            List<Dictionary<string, string>> paramArray = new List<Dictionary<string, string>>();
            jalreraMessage.addStringFieldValueInSubField(paramArray, "acquirerID", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x47 }));
            // The acquirer name is decoded with the system default encoding instead of the Utility
            // converter. A missing tag gives an empty array, which decodes to an empty string.
            var acqNameBytes = findTagValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x50 });
            jalreraMessage.addStringFieldValueInSubField(paramArray, "acquirerName", Encoding.Default.GetString(acqNameBytes));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "payments", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x42 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "paymentsNumber", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x53 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "reversal", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x43 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "reversalNumber", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x54 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "cashBackCreditPayment", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x40 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "cashBackCreditPaymentNumber", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x51 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "tipCreditPayment", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x41 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "tipCreditPaymentNumber", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x52 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "refundCredit", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x44 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "refundCreditNumber", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x55 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "ToNotifyPayment", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x45 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "ToNotifyPaymentNumber", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x56 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "TotAcquirerAmount", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x46 }));
            jalreraMessage.addStringFieldValueInSubField(paramArray, "TotAcquirerAmountSign", parseBerEncodedAsciiHexValue(AcqStructObjects, new byte[] { 0x9f, 0x86, 0x59 }));

            jalreraMessage.addAcqStruct(paramArray, index);


            // parseReceipt reads the top-level body, not this acquirer's children, so each call
            // adds the same receipt fields.
            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// Fills the fields of a reversal result. Unlike the refund result, its additional data
        /// comes from template tag BF 86 90 01, and it also reads the approval code and the field
        /// 62 and field 48 data.
        /// </summary>
        private void parseReversalResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("transactionId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x17 }));
            jalreraMessage.addStringFieldValue("paymentResult", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x1A }));
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("technologyType", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x18 }));
            jalreraMessage.addStringFieldValue("stan", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x41 }));
            jalreraMessage.addStringFieldValue("acquirerId", parseAcquirerIdString());
            jalreraMessage.addStringFieldValue("acquirerName", parseBerEncodedStringValue(new byte[] { 0xDF, 0x38 }));
            jalreraMessage.addStringFieldValue("merchantId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x16 }));
            jalreraMessage.addStringFieldValue("transactionDate", parseBerEncodedAsciiHexValue(new byte[] { 0x9a }));
            jalreraMessage.addStringFieldValue("transactionTime", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x21 }));
            jalreraMessage.addStringFieldValue("amount", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x02 }));
            jalreraMessage.addStringFieldValue("currency", parseBerEncodedAsciiHexValue(new byte[] { 0x5F, 0x2A }));
            jalreraMessage.addStringFieldValue("pan", parseBerEncodedStringValue(new byte[] { 0x5A }));
            jalreraMessage.addStringFieldValue("approvalCode", parseBerEncodedStringValue(new byte[] { 0x89 }));
            jalreraMessage.addStringFieldValue("field62AddData", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x1B }));
            jalreraMessage.addStringFieldValue("field48Data", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x1D }));
            jalreraMessage.addStringFieldValue("addData", parseBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x90, 0x01 }));
         

            jalreraMessage.addStringFieldValue("receiptDataFields", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x80, 0x07 }));
            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// Fills the fields of a payment result. It uses the reversal layout plus extTrxId,
        /// cashbackAmount, aid and id-online, and ends with any receipt rows.
        /// </summary>
        private void parsePaymentResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("transactionId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x17 }));
            jalreraMessage.addStringFieldValue("extTrxId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x68 }));
            jalreraMessage.addStringFieldValue("paymentResult", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x1A }));
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("technologyType", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x18 }));
            jalreraMessage.addStringFieldValue("stan", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x41 }));
            jalreraMessage.addStringFieldValue("acquirerId", parseAcquirerIdString());
            jalreraMessage.addStringFieldValue("acquirerName", parseBerEncodedStringValue(new byte[] { 0xDF, 0x38 }));
            jalreraMessage.addStringFieldValue("merchantId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x16 }));
            jalreraMessage.addStringFieldValue("transactionDate", parseBerEncodedAsciiHexValue(new byte[] { 0x9a }));
            jalreraMessage.addStringFieldValue("transactionTime", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x21 }));
            jalreraMessage.addStringFieldValue("amount", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x02 }));
            jalreraMessage.addStringFieldValue("cashbackAmount", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x35 }));

            jalreraMessage.addStringFieldValue("currency", parseBerEncodedAsciiHexValue(new byte[] { 0x5F, 0x2A }));
            jalreraMessage.addStringFieldValue("pan", parseBerEncodedStringValue(new byte[] { 0x5A }));
            jalreraMessage.addStringFieldValue("aid", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x06 }));
            jalreraMessage.addStringFieldValue("approvalCode", parseBerEncodedStringValue(new byte[] { 0x89 }));
            jalreraMessage.addStringFieldValue("field62AddData", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x1B }));
            jalreraMessage.addStringFieldValue("id-online", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x03 }));
            jalreraMessage.addStringFieldValue("field48Data", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x1D }));
            jalreraMessage.addStringFieldValue("addData", parseBerEncodedAsciiHexValue(new byte[] { 0xBF, 0x86, 0x90, 0x01 }));

            jalreraMessage.addStringFieldValue("receiptDataFields", parseBerEncodedAsciiHexValue(new byte[] { 0x9F, 0x86, 0x80, 0x07 }));
            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// Gets the acquirer id shared by the payment, reversal, refund and pre-authorisation
        /// parsers.
        /// </summary>
        private string parseAcquirerIdString()
        {
            string acquirerId;

            acquirerId = parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x01 });

            // Drops the first hex character when there is one, so for example 0123 becomes 123. An
            // empty result stays empty instead of failing in Substring.
            acquirerId = acquirerId.Length > 0 ? acquirerId.Substring(1) : "";

            return acquirerId;
        }

        /// <summary>
        /// Reads terminal id and status from inside the first TID group template, BF 86 81 00, not
        /// from the top level. Other groups are not read.
        /// </summary>
        private void parseGetStatusResultBody(JalreraMessage jalreraMessage)
        {
            TlvDataObject[] tlvDataObjects = findTag(berTlvDataObjects, new byte[] { 0xBF, 0x86, 0x81, 0x00 }).getChildrenTlvDataObject();

            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("tidStatus", parseBerEncodedAsciiHexValue(tlvDataObjects, new byte[] { 0x9f, 0x82, 0x02 }));
        }

        /// <summary>
        /// Adds the result fields as hex text and the type as a base-16 integer, then any receipt
        /// rows.
        /// </summary>
        private void parsePrimoDllResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("terminalId", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x82, 0x01 }));
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("resultMsg", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x60 }));
            jalreraMessage.addStringFieldValue("acquirerList", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x61 }));
            jalreraMessage.addStringFieldValue("funcCode", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x62 }));
            jalreraMessage.addIntegerFieldValue("type", parseBerEncodedIntegerValue(new byte[] { 0x9F, 0x86, 0x23 }), 16);
            parseReceipt(jalreraMessage);
        }

        /// <summary>
        /// A disconnect request has no body fields, so the message holds only the header fields and
        /// any actionCode.
        /// </summary>
        private void parseDisconnectRequestBody(JalreraMessage jalreraMessage)
        {
        }

        /// <summary>
        /// The byte count is taken as an integer and stored in base 10.
        /// </summary>
        private void parseReceiveDataRequestBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addIntegerFieldValue("bytesToRead", parseBerEncodedIntegerValue(new byte[] { 0x9f, 0x86, 0x22 }), 10);
        }

        /// <summary>
        /// The payload is kept as hex text, not decoded to characters.
        /// </summary>
        private void parseSendDataRequestBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("dataToSend", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x20 }));
        }

        /// <summary>
        /// Takes connection parameters from template FF 04 when it is present, and otherwise from
        /// FF 05.
        /// </summary>
        private void parseConnectionRequestBody(JalreraMessage jalreraMessage)
        {
            TlvDataObject tlvConnectionRequestTemplate;

            tlvConnectionRequestTemplate = findTag(berTlvDataObjects, new byte[] { 0xFF, 0x04 });

            if (tlvConnectionRequestTemplate != null)
            {
                parseConnectionParameters(jalreraMessage, tlvConnectionRequestTemplate);
            }
            else
            {
                tlvConnectionRequestTemplate = findTag(berTlvDataObjects, new byte[] { 0xFF, 0x05 });

                parseConnectionParameters(jalreraMessage, tlvConnectionRequestTemplate);
            }
        }

        /// <summary>
        /// Reads the DF 56 value among the template's children, not at the top level.
        /// </summary>
        private void parseConnectionParameters(JalreraMessage jalreraMessage, TlvDataObject tlvDataObject)
        {
            TlvDataObject connectionRequestParameters;
            byte[] addressAndPort;

            connectionRequestParameters = tlvDataObject;

            addressAndPort = findTagValue(connectionRequestParameters.getChildrenTlvDataObject(), new byte[] { 0xDF, 0x56 });

            // Only a 20-byte value is used: the first 15 bytes are the host address and the last 5
            // bytes are the port, both as text with padding trimmed. Any other length adds neither
            // field.
            if (addressAndPort.Length == 20)
            {
                jalreraMessage.addStringFieldValue("hostIpAddress", Utility.byteArrayToString(copyRawField(addressAndPort, 0, 15)).Trim());
                jalreraMessage.addStringFieldValue("hostIpPort", Utility.byteArrayToString(copyRawField(addressAndPort, 15, 5)).Trim());
            }
        }

        /// <summary>
        /// Splits the receipt blob in tag 9F 86 13 into rows. Each row is 4 attribute bytes
        /// followed by text that ends in a line feed (0x0A). For example, [a0 a1 a2 a3 'H' 'i' 0A
        /// b0 b1 b2 b3 'O' 'K' 0A] gives row 1 text "Hi" with attributes from bytes 0-3, and row 2
        /// text "OK" with attributes from bytes 7-10.
        /// </summary>
        private void parseReceipt(JalreraMessage jalreraMessage)
        {
            int receiptNumRows;
            receiptNumRows = 0;
            // An absent tag gives an empty array, which yields no rows. receiptNumRows is still
            // set to 0 below.
            byte[] receiptData = parseBerEncodedByteArrayValue(new byte[] { 0x9f, 0x86, 0x13 });

            if (receiptData != null)
            {

                int startInd;

                // Skips the 4 attribute bytes in front of the first row's text.
                startInd = 4;
                String strStart = "jalreraTicket";

                // When the blob starts with the 13-byte marker, the first row's attributes follow
                // it, so the text starts at offset 17 instead of 4.
                if (strStart.Equals(parseStringFieldValue(copyRawField(receiptData, 0, strStart.Length))))
                    startInd += strStart.Length;
                int substringLenght = 0;


                // Scans forward one byte at a time. Text after the last line feed never completes
                // a row and is ignored.
                while (startInd + substringLenght < receiptData.Length)
                {
                    //searches the line feed that marks the end of a row
                    if (receiptData[startInd + substringLenght] == 0x0a)
                    {
                        receiptNumRows++;
                        // The text runs from startInd up to, but not including, the line feed.
                        String text = parseStringFieldValue(Utility.ArrayCopyOfRange(receiptData, startInd, startInd + substringLenght));
                        jalreraMessage.addStringFieldValue(buildFieldName("receiptRow{0:d}Text", receiptNumRows), text);
                        // The row's attributes are the 4 bytes just before its text, kept as raw
                        // binary.
                        CLBuffer rowAttributes = new CLBuffer(Utility.ArrayCopyOfRange(receiptData, startInd - 4, startInd));
                        jalreraMessage.addBinaryFieldValue(buildFieldName("receiptRow{0:d}Attributes", receiptNumRows), rowAttributes);

                        // Moves past the text, its line feed and the next row's 4 attribute bytes.
                        // In the example above, 4 + 2 + 1 + 4 = 11, which is where "OK" starts.
                        startInd += substringLenght +1+4;
                        substringLenght=0;

                    }
                    else
                        substringLenght++;
                }

            }

            // Always added, so a reader can rely on receiptNumRows being present. Rows are
            // numbered from 1 up to this count.
            jalreraMessage.addIntegerFieldValue("receiptNumRows", receiptNumRows, 10);
        }

        #endregion

        #region Utility functions

        /// <summary>
        /// Puts the row number into a pattern such as receiptRow{0:d}Text, so row 3 becomes
        /// receiptRow3Text.
        /// </summary>
        private string buildFieldName(string formatString, int rowNumber)
        {
            return string.Format(formatString, rowNumber);
        }
        /// <summary>
        /// Searches only the given array, not nested templates, and turns the value bytes into hex
        /// text.
        /// </summary>
        private string parseBerEncodedAsciiHexValue(TlvDataObject[] tlvDataObjects, byte[] tagId)
        {
            return Utility.byteArrayToAsciiHex(findTagValue(tlvDataObjects, tagId));
        }

        /// <summary>
        /// Same as the overload above, but searches the top-level objects of the current body.
        /// </summary>
        private string parseBerEncodedAsciiHexValue(byte[] tagId)
        {
            return parseBerEncodedAsciiHexValue(berTlvDataObjects, tagId);
        }

        /// <summary>
        /// Turns the raw value bytes of a top-level tag into an integer. A missing tag passes an
        /// empty array to the converter.
        /// </summary>
        private int parseBerEncodedIntegerValue(byte[] tagId)
        {
            return Utility.buildIntegerValueFromByteArray(findTagValue(tagId));
        }

        private byte[] parseBerEncodedByteArrayValue(byte[] tagId)
        {
            return findTagValue(tagId);
        }

        private string parseBerEncodedStringValue(byte[] tagId)
        {
            return Utility.byteArrayToString(parseBerEncodedByteArrayValue(tagId));
        }

        /// <summary>
        /// Looks a tag up in the top-level objects of the current body only.
        /// </summary>
        private byte[] findTagValue(byte[] tagId)
        {
            return findTagValue(berTlvDataObjects, tagId);
        }

        /// <summary>
        /// A missing tag gives an empty array rather than null, so callers can convert the result
        /// without checking for it.
        /// </summary>
        private byte[] findTagValue(TlvDataObject[] tlvDataObjects, byte[] tagId)
        {
            TlvDataObject objFound;

            objFound = findTag(tlvDataObjects, tagId);
            if (objFound == null) return new byte[] { };

            return objFound.getValue();
        }

        /// <summary>
        /// Compares whole tag byte sequences on one level only, without looking into children. It
        /// returns null when nothing matches.
        /// </summary>
        private TlvDataObject findTag(TlvDataObject[] tlvDataObjects, byte[] tagId)
        {
            TlvDataObject tlvObj = null;

            // The loop does not stop at the first match, so when a tag appears more than once the
            // last one wins.
            for (int i = 0; i < tlvDataObjects.Length; i++)
            {
                if (tlvDataObjects[i].getTag().SequenceEqual(tagId))
                {
                    tlvObj = tlvDataObjects[i];
                }
            }

            return tlvObj;
        }

        /// <summary>
        /// Frame size is header plus body plus tail, for example 33 + 0 + 5 = 38 bytes for an empty
        /// body.
        /// </summary>
        private int calculateMessageSize(int bodyLength)
        {
            return HEADER_SIZE + bodyLength + TAIL_SIZE;
        }

        private int parseNumericFieldToIntegerValue(byte[] numericFieldByteArray)
        {
            return Utility.buildIntegerValueFromByteArray(numericFieldByteArray);
        }

        private string parseNumericFieldToStringValue(byte[] numericFieldByteArray, int baseValue)
        {
            return Utility.buildNumericStringValueFromByteArray(numericFieldByteArray, baseValue);
        }

        private string parseStringFieldValue(byte[] byteArray)
        {
            return Utility.byteArrayToString(byteArray);
        }

        /// <summary>
        /// Passes an end index of offset plus length, so for example offset 29 and length 4 take
        /// bytes 29 to 32.
        /// </summary>
        private byte[] copyRawField(byte[] rawMessage, int fieldOffset, int fieldLength)
        {
            return Utility.ArrayCopyOfRange(rawMessage, fieldOffset, fieldOffset + fieldLength);
        }
        /// <summary>
        /// The body length is the last 4 bytes of the 33-byte header.
        /// </summary>
        private int parseBodyLengthFromRawMessage(byte[] rawMessage)
        {
            return parseNumericFieldToIntegerValue(copyRawField(rawMessage, 29, 4));
        }

        /// <summary>
        /// Drops bytes from the front until byte 0 is 0x02 and byte 3 is 0x01. It stops checking
        /// once 4 or fewer bytes remain, so a short buffer is left as it is.
        /// </summary>
        private void filterSpuriousExtraBytes()
        {
            byte[] rawBuffer;

            while (buffer.getDataBuffer().Length > 4)
            {
                rawBuffer = buffer.getDataBuffer();

                // Both start markers must match. A lone 0x02 whose fourth byte is not 0x01 is
                // treated as noise and removed.
                if ((rawBuffer[0] == 0x02) && (rawBuffer[3] == 0x01)) break;

                buffer.setDataBlockPointer(1);
                buffer.deleteBefore();
            }
        }

        /// <summary>
        /// Like findTag, but returns the matched template's children, or an empty array when the
        /// tag is missing, so callers can search the result directly.
        /// </summary>
        private TlvDataObject[] findTagChildren(TlvDataObject[] tlvDataObjects, byte[] tagId)
        {
            TlvDataObject tlvObj;
            TlvDataObject[] children = new TlvDataObject[] { };

            tlvObj = findTag(tlvDataObjects, tagId);

            if (tlvObj == null)
                return children;

            return tlvObj.getChildrenTlvDataObject();
        }

        #endregion

        /// <summary>
        /// Adds the Wi-Fi operation result and status as hex text, and the access point and list
        /// fields as text.
        /// </summary>
        private void parsePosWifiConnection(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
            jalreraMessage.addStringFieldValue("posWifiPerfOp", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x2a }));
            jalreraMessage.addStringFieldValue("posWifiConnStatus", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x2d }));
            jalreraMessage.addStringFieldValue("posWifiConnAP", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x2e }));
            jalreraMessage.addStringFieldValue("posWifiConnList", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x2f }));
           
        }

        /// <summary>
        /// Both send-file message types carry only the result tag, stored as hex text.
        /// </summary>
        private void parseSendFileResponse(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("result", parseBerEncodedAsciiHexValue(new byte[] { 0x9f, 0x86, 0x11 }));
        }

        /// <summary>
        /// Reads the generic status message fields as text, from tags 9F 86 10, 9F 86 21 and 9F 86
        /// 44.
        /// </summary>
        private void parseStatusMessageResultBody(JalreraMessage jalreraMessage)
        {
            jalreraMessage.addStringFieldValue("userId", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x10 }));
            jalreraMessage.addStringFieldValue("statusMessage", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x21 }));
            jalreraMessage.addStringFieldValue("code", parseBerEncodedStringValue(new byte[] { 0x9f, 0x86, 0x44 }));
        }

    }
}
