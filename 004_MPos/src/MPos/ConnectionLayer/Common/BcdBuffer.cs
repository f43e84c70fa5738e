/*
 * Packs a decimal string or integer into BCD bytes, two digits per byte with the first digit in
 * the high nibble, and unpacks them again. Each building constructor sets justification and filler
 * before calling buildBcdBufferFromStringValue, because the build reads both fields. The
 * byte-array constructors keep the given bytes as they are. getStringValue only reads back
 * correctly when fieldSize and justification match the values used to build, since together they
 * decide which padding nibble is trimmed.
 */
using System;

namespace MPos.ConnectionLayer.Common
{
    public class BcdBuffer
    {
        /// <summary>
        /// Justification decides which end of an odd-length field gets the filler nibble:
        /// left-justified appends it at the tail, right-justified puts it at the head.
        /// </summary>
        public static readonly int LEFT_JUSTIFIED = 0;
        public static readonly int RIGHT_JUSTIFIED = 1;

        private int fieldSize;
        private byte[] bcdBuffer;
        private int justification = BcdBuffer.LEFT_JUSTIFIED;
        /// <summary>
        /// Filler nibble for odd field sizes. It defaults to zero unless one of the four-argument
        /// constructors sets it.
        /// </summary>
        private byte filler;

        /// <summary>
        /// Bytes needed for fieldSize digits, rounded up: 5 digits give 5/2 + 5%2 = 3 bytes.
        /// </summary>
        public static int calculateBufferSizeFromFieldSize(int fieldSize)
        {
            return fieldSize / 2 + fieldSize % 2;
        }

        public BcdBuffer(int fieldSize, int fieldValue)
        {
            buildBcdBufferFromIntegerValue(fieldSize, fieldValue);
        }

        public BcdBuffer(int fieldSize, int fieldValue, int justification)
        {
            this.justification = justification;
            buildBcdBufferFromIntegerValue(fieldSize, fieldValue);
        }

        public BcdBuffer(int fieldSize, int fieldValue, int justification, byte filler)
        {
            this.justification = justification;
            this.filler = filler;
            buildBcdBufferFromIntegerValue(fieldSize, fieldValue);
        }

        public BcdBuffer(int fieldSize, String fieldValue)
        {
            buildBcdBufferFromStringValue(fieldSize, fieldValue);
        }

        public BcdBuffer(int fieldSize, String fieldValue, int justification)
        {
            this.justification = justification;
            buildBcdBufferFromStringValue(fieldSize, fieldValue);
        }

        public BcdBuffer(int fieldSize, String fieldValue, int justification, byte filler)
        {
            this.justification = justification;
            this.filler = filler;
            buildBcdBufferFromStringValue(fieldSize, fieldValue);
        }

        /// <summary>
        /// Keeps the given array reference. fieldSize must match it for decimalsToRemove to trim
        /// correctly: 2 bytes with fieldSize 3 trims one nibble.
        /// </summary>
        public BcdBuffer(int fieldSize, byte[] bcdBuffer)
        {
            this.fieldSize = fieldSize;
            this.bcdBuffer = bcdBuffer;
        }

        public BcdBuffer(int fieldSize, byte[] bcdBuffer, int justification)
            : this(fieldSize, bcdBuffer)
        {
            this.justification = justification;
        }

        /// <summary>
        /// Prepends the nibble's hex character numOfNibblesToAdd times; it is called with nibble 0
        /// to zero-pad short values.
        /// </summary>
        private String addNibblesToHead(int numOfNibblesToAdd, String fieldValue, byte nibble)
        {
            for (int i = 0; i < numOfNibblesToAdd; i++)
            {
                fieldValue = nibbleToString(nibble) + fieldValue;
            }

            return fieldValue;
        }

        private String addOneNibbleToHead(String fieldValue, byte nibble)
        {
            return addNibblesToHead(1, fieldValue, nibble);
        }

        private String addOneNibblesToTail(String fieldValue, byte nibble)
        {
            fieldValue = fieldValue + nibbleToString(nibble);

            return fieldValue;
        }

        /// <summary>
        /// Formats as uppercase hex, so filler 0x0F becomes "F" and packs back as 15.
        /// </summary>
        private String nibbleToString(byte nibble)
        {
            return String.Format("{0:X}", nibble);
        }

        /// <summary>
        /// Convert.ToInt32 throws FormatException if the trimmed string still holds a non-decimal
        /// character such as an F filler.
        /// </summary>
        public int getIntValue()
        {
            return Convert.ToInt32(getStringValue());
        }

        public String getStringValue()
        {
            String stringValue = "";

            for (int i = 0; i < bcdBuffer.Length; i++)
            {
                for (int j = 0; j < 2; j++)
                {
                    // j = 0 takes the high nibble and j = 1 the low one, matching the order used
                    // when packing.
                    int nibble = (bcdBuffer[i] >> (j == 0 ? 4 : 0)) & 0x0F;
                    // Digits above 9 appear as hex letters, so filler nibbles show up here before
                    // trimming.
                    stringValue += String.Format(nibble > 9 ? "{0:X}" : "{0:d}", nibble);
                }
            }

            stringValue = trimNotMeaningfulDigits(stringValue);

            return stringValue;
        }

        /// <summary>
        /// Removes the padding nibble from the end where it was added; decimalsToRemove is 0 for
        /// even field sizes. Example: fieldSize 3, value 12, left-justified packs "0120" into 0x01
        /// 0x20, and unpacking trims one trailing digit to return "012".
        /// </summary>
        private String trimNotMeaningfulDigits(String valueString)
        {
            if (justification == LEFT_JUSTIFIED)
            {
                valueString = trimTrailingDigits(valueString, decimalsToRemove());
            }
            else
            {
                valueString = trimLeadingDigits(valueString, decimalsToRemove());
            }

            return valueString;
        }
        private String trimTrailingDigits(String valueString, int numDigitsToTrim)
        {
            valueString = Utility.Substring(valueString, 0, valueString.Length - numDigitsToTrim);
            return valueString;
        }

        private String trimLeadingDigits(String valueString, int numDigitsToTrim)
        {
            valueString = Utility.Substring(valueString, numDigitsToTrim, valueString.Length);
            return valueString;
        }

        public byte[] getBcdBuffer()
        {
            return bcdBuffer;
        }

        private void buildBcdBufferFromIntegerValue(int fieldSize, int fieldValue)
        {
            String fieldValueString = fieldValue.ToString();
            buildBcdBufferFromStringValue(fieldSize, fieldValueString);
        }

        /// <summary>
        /// fieldSize and justification must be set before this runs, since decimalsToRemove and
        /// filler placement read them.
        /// </summary>
        private void buildBcdBufferFromStringValue(int fieldSize, String fieldValue)
        {
            this.fieldSize = fieldSize;

            int bufferSize = calculateBufferSizeFromFieldSize(fieldSize);

            bcdBuffer = new byte[bufferSize];

            // Zero-pads on the left up to fieldSize digits; a value that is already longer is left
            // as is.
            if (fieldSize > fieldValue.Length)
            {
                fieldValue = addNibblesToHead(fieldSize - fieldValue.Length, fieldValue, 0);
            }

            // An odd digit count leaves half a byte free, which takes the filler nibble. Example:
            // fieldSize 3, value 12, right-justified with filler 0x0F gives "F012", packed as 0xF0
            // 0x12.
            if (isOddNibbleAligned(fieldSize))
            {
                if (justification == LEFT_JUSTIFIED)
                {
                    fieldValue = addOneNibblesToTail(fieldValue, filler);
                }
                else
                {
                    fieldValue = addOneNibbleToHead(fieldValue, filler);
                }
            }

            for (int i = 0; i < bufferSize; i++)
            {
                bcdBuffer[i] = 0;
                for (int j = 0; j < 2; j++)
                {
                    // Reads the single character at position i*2+j. Convert.ToInt32 with base 16
                    // throws FormatException for anything that is not a hex digit.
                    String nibble = Utility.Substring(fieldValue, i * 2 + j, i * 2 + 1 + j);
                    bcdBuffer[i] += (byte)(Convert.ToInt32(nibble, 16) << (j == 0 ? 4 : 0));
                }
            }
        }

        private bool isOddNibbleAligned(int fieldSize)
        {
            return fieldSize % 2 == 1;
        }

        /// <summary>
        /// Counts the padding nibbles as two per byte minus the field digits, which gives 0 or 1
        /// for buffers built here.
        /// </summary>
        private int decimalsToRemove()
        {
            return bcdBuffer.Length * 2 - fieldSize;
        }
    }
}
