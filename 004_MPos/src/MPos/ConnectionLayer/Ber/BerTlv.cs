/*
 * Encodes and decodes BER-style TLV data. append writes each TlvDataObject as its tag bytes, then
 * a short- or long-form length, then the value. parse walks a byte array back into objects and
 * uses a fresh BerTlv for every constructed tag it meets. For a compound object the children are
 * encoded first into compoundValue, and the length and value steps then read that field through
 * valueOf, so that field is state shared between those calls. sizeOf runs the full encoding into a
 * scratch buffer only to measure it.
 */
using MPos.ConnectionLayer.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace MPos.ConnectionLayer.Ber
{
    public class BerTlv
    {
        /// <summary>
        /// Encoded children of the compound object being appended; buildCompoundValue sets it and
        /// valueOf reads it during the same append call.
        /// </summary>
        private byte[] compoundValue;

        /// <summary>
        /// The result is the exact byte count append would write, including the tags and length
        /// prefixes of nested children.
        /// </summary>
        public int sizeOf(TlvDataObject[] tlvDataObjects)
        {
            CLBuffer output = new CLBuffer();
            append(output, tlvDataObjects);
            return output.getSize();
        }

        public void append(CLBuffer buffer, TlvDataObject tlvDataObject)
        {
            // This must run before appendLength, because the length and value steps both read
            // compoundValue instead of the object's own value, which is null for compound objects.
            if (tlvDataObject.isCompound())
            {
                buildCompoundValue(tlvDataObject);
            }

            appendTag(buffer, tlvDataObject);

            appendLength(buffer, tlvDataObject);

            appendValue(buffer, tlvDataObject);
        }

        public void append(CLBuffer buffer, TlvDataObject[] tlvDataObjects)
        {
            for (int tlvDataObjectIdx = 0; tlvDataObjectIdx < tlvDataObjects.Length; tlvDataObjectIdx++)
            {
                append(buffer, tlvDataObjects[tlvDataObjectIdx]);
            }
        }

        /// <summary>
        /// Searches only the given level, not the children of compound objects. Tags are compared
        /// by byte content, and the first match is returned, or null when none matches.
        /// </summary>
        public TlvDataObject lookForTag(TlvDataObject[] tlvDataObjects, byte[] tag)
        {
            for (int tlvDataObjectIdx = 0; tlvDataObjectIdx < tlvDataObjects.Length; tlvDataObjectIdx++)
            {

                if (tlvDataObjects[tlvDataObjectIdx].getTag().SequenceEqual(tag))
                {
                    return tlvDataObjects[tlvDataObjectIdx];
                }

            }
            return null;
        }

        private void buildCompoundValue(TlvDataObject tlvDataObject)
        {
            // A separate instance encodes the children, so nested compound children set their own
            // compoundValue and do not overwrite this one's before it is read.
            BerTlv berTlv = new BerTlv();
            CLBuffer childrenTlvBuffer = new CLBuffer();
            for (int childIdx = 0; childIdx < tlvDataObject.getChildrenTlvDataObject().Length; childIdx++)
            {
                berTlv.append(childrenTlvBuffer, tlvDataObject.getChildrenTlvDataObject()[childIdx]);
            }
            compoundValue = childrenTlvBuffer.getDataBuffer();
        }

        private byte[] valueOf(TlvDataObject tlvDataObject)
        {
            if (tlvDataObject.isCompound())
            {
                return compoundValue;
            }
            else
            {
                return tlvDataObject.getValue();
            }
        }

        private void appendValue(CLBuffer buffer, TlvDataObject tlvDataObject)
        {
            buffer.appendDataBlock(valueOf(tlvDataObject));
        }

        private bool isAppendingLongFormLength(TlvDataObject tlvDataObject)
        {
            // Lengths 0 to 127 fit the one-byte short form; 128 (0x80) and above switch to the
            // long form.
            return valueOf(tlvDataObject).Length > 0x7F;
        }

        private void appendLength(CLBuffer buffer, TlvDataObject tlvDataObject)
        {
            byte[] lengthData;
            if (isAppendingLongFormLength(tlvDataObject))
            {
                lengthData = buildLongFormLength(tlvDataObject);
            }
            else
            {
                lengthData = buildShortFormLength(tlvDataObject);
            }
            buffer.appendDataBlock(lengthData);

        }

        private byte[] buildShortFormLength(TlvDataObject tlvDataObject)
        {
            return new[] { (byte)(valueOf(tlvDataObject).Length) };
        }

        private byte[] buildLongFormLength(TlvDataObject tlvDataObject)
        {
            // In the long form the first byte is 0x80 plus the number of length bytes that follow,
            // taken from HexBuffer; if it yields two bytes, the prefix is 0x82.
            HexBuffer lengthBuffer = new HexBuffer(valueOf(tlvDataObject).Length);
            int lengthBufferSize = lengthBuffer.getHexBuffer().Length;
            byte[] lengthData = new byte[1 + lengthBufferSize];
            lengthData[0] = (byte)(0x80 + lengthBufferSize);
            Array.Copy(lengthBuffer.getHexBuffer(), 0, lengthData, 1, lengthBuffer.getHexBuffer().Length);

            return lengthData;
        }

        private void appendTag(CLBuffer buffer, TlvDataObject tlvDataObject)
        {
            buffer.appendDataBlock(tlvDataObject.getTag());
        }

        public TlvDataObject[] parse(byte[] buffer)
        {
            List<TlvDataObject> tlvDataObjects = new List<TlvDataObject>();
            CLBuffer inputBuffer = new CLBuffer(buffer);
            while (inputBuffer.leftDataBytes() > 0)
            {
                byte[] tag = parseTag(inputBuffer);
                long length = parseLength(inputBuffer);
                // The declared length is checked against the remaining bytes before any value is
                // read, so truncated or corrupt input throws instead of reading past the buffer.
                if (length < 0 || length > inputBuffer.leftDataBytes())
                {
                    throw new ArgumentOutOfRangeException("buffer", "TLV length exceeds the available data");
                }
                if (isCompoundTag(tag))
                {
                    BerTlv berTlv = new BerTlv();
                    // A constructed tag's value is parsed as its own TLV sequence from exactly
                    // length bytes, which gives a compound object with children.
                    tlvDataObjects.Add(new TlvDataObject(tag,
                           berTlv.parse(inputBuffer.readDataBlock((int)length))));
                }
                else
                {
                    byte[] value = parseValue(inputBuffer, (int)length);
                    tlvDataObjects.Add(new TlvDataObject(tag, value));
                }
            }
            return tlvDataObjects.ToArray();
        }

        private Boolean isCompoundTag(byte[] tag)
        {
            // Bit 0x20 of the first tag byte marks a constructed tag; 0x9F has it clear, so tag 9F
            // 86 1F is primitive.
            return (tag[0] & 0x20) != 0;
        }


        private byte[] parseValue(CLBuffer dataBuffer, int length)
        {
            return dataBuffer.readDataBlock(length);
        }

        private long parseLength(CLBuffer dataBuffer)
        {
            byte[] firstLengthByte = dataBuffer.readDataBlock(1);
            if (isParsingLongFormLength(firstLengthByte))
            {
                return parseLongFormLength(dataBuffer, firstLengthByte);
            }
            else
            {
                return parseShortFormLength(firstLengthByte);
            }
        }

        private Boolean isParsingLongFormLength(byte[] firstLengthByte)
        {
            return (firstLengthByte[0] & 0x80) == 0x80;
        }

        private long parseShortFormLength(byte[] firstLengthByte)
        {
            return new HexBuffer(firstLengthByte).getIntValue();
        }

        private long parseLongFormLength(CLBuffer dataBuffer, byte[] firstLengthByte)
        {
            // The low seven bits give the number of length bytes that follow, so 0x82 means the
            // next two bytes carry the length.
            int lengthBufferSize = firstLengthByte[0] & 0x7F;
            HexBuffer lengthBuffer = new HexBuffer(dataBuffer.readDataBlock(lengthBufferSize));
            return lengthBuffer.getIntValue();
        }

        private byte[] parseTag(CLBuffer dataBuffer)
        {
            CLBuffer tagBuffer = new CLBuffer();
            tagBuffer.insertDataBlock(dataBuffer.readDataBlock(1));

            // All five low bits set in the first byte means more tag bytes follow. For 9F 86 1F:
            // 0x9F & 31 is 31, so 0x86 is read; 0x86 has bit 128 set, so 0x1F is read; 0x1F lacks
            // that bit, which ends a three-byte tag.
            if ((tagBuffer.getDataBuffer()[0] & 31) == 31)
            {
                tagBuffer.appendDataBlock(dataBuffer.readDataBlock(1));

                while ((tagBuffer.getDataBuffer()[tagBuffer.getSize() - 1] & 128) != 0)
                {
                    tagBuffer.appendDataBlock(dataBuffer.readDataBlock(1));
                }
            }
            return tagBuffer.getDataBuffer();
        }
    }
}
