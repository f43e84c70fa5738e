/*
 * Holds raw bytes and converts them to and from integers or hex text, treating the first byte as
 * most significant. String input is parsed two hex characters per byte, and integers become four
 * big-endian bytes. The size-taking constructors pass the result through Utility.resizeBuffer.
 * getStringValue and getIntValue read the bytes back in the same big-endian order.
 */
using System;

namespace MPos.ConnectionLayer.Common
{
    public class HexBuffer
    {
        public static readonly int LEFT_ALIGNMENT = 1;
        public static readonly int RIGHT_ALIGNMENT = 2;

        private byte[] hexBuffer;

        public HexBuffer(byte[] hexBuffer)
        {
            this.hexBuffer = hexBuffer;
        }

        public HexBuffer(byte[] hexBuffer, int size)
        {
            this.hexBuffer = Utility.resizeBuffer(hexBuffer, size, 0);
        }

        public HexBuffer(long intValue)
        {
            buildHexBuffer(intValue);

            suppressLeadingZeroes();
        }

        public HexBuffer(String stringValue)
        {
            buildHexBuffer(stringValue, '0', LEFT_ALIGNMENT);
        }

        public HexBuffer(String stringValue, char filler)
        {
            buildHexBuffer(stringValue, filler, LEFT_ALIGNMENT);
        }

        public HexBuffer(String stringValue, char filler, int alignment)
        {
            buildHexBuffer(stringValue, filler, alignment);
        }

        public HexBuffer(String stringValue, int size)
        {
            buildHexBuffer(stringValue, '0', LEFT_ALIGNMENT);
            hexBuffer = Utility.resizeBuffer(hexBuffer, size, 0);
        }

        public HexBuffer(int intValue, int size)
        {
            buildHexBuffer(intValue);
            hexBuffer = Utility.resizeBuffer(hexBuffer, size, 0);
        }

        /// <summary>
        /// Accumulates bytes from the last one with weights 1, 256, 65536 and so on. Example: bytes
        /// 0x01 0x02 give 2 + 1 * 256 = 258.
        /// </summary>
        public long getIntValue()
        {
            long value = 0;
            long weight = 1;

            for (int i = hexBuffer.Length - 1; i >= 0; i--)
            {
                value += (256 + hexBuffer[i]) % 256 * weight;
                weight *= 256;
            }

            return value;
        }

        public String getStringValue()
        {
            String stringValue = "";

            for (int i = 0; i < hexBuffer.Length; i++)
            {
                // Writes two uppercase hex characters per byte, so 0x0A becomes "0A".
                stringValue += String.Format("{0:X2}", hexBuffer[i]);
            }

            return stringValue;
        }

        public byte[] getHexBuffer()
        {
            return hexBuffer;
        }

        /// <summary>
        /// Subtracting each byte from 255 flips every bit, so 0x0F becomes 0xF0. The result is
        /// wrapped in a new HexBuffer.
        /// </summary>
        public HexBuffer complement()
        {
            byte[] complementHexBuffer = Utility.ArrayCopyOfRange(hexBuffer, 0, hexBuffer.Length);

            for (int i = 0; i < complementHexBuffer.Length; i++)
            {
                complementHexBuffer[i] = (byte)(255 - complementHexBuffer[i]);
            }

            return new HexBuffer(complementHexBuffer);
        }

        /// <summary>
        /// Only the low 32 bits of the value are kept. Example: 258 becomes 0x00 0x00 0x01 0x02.
        /// </summary>
        private void buildHexBuffer(long intValue)
        {
            hexBuffer = new byte[4];

            for (int i = 3; i >= 0; i--)
            {
                hexBuffer[i] = (byte)((intValue >> (8 * (3 - i))) & 0xFF);
            }
        }

        private void suppressLeadingZeroes()
        {
            hexBuffer = Utility.suppressLeadingZeroesFromBuffer(hexBuffer, 1, 0);
        }

        /// <summary>
        /// An odd-length string gets the filler character at the end for LEFT_ALIGNMENT or at the
        /// start for RIGHT_ALIGNMENT. Example: "ABC" with filler '0' gives 0xAB 0xC0 left-aligned
        /// and 0x0A 0xBC right-aligned. An empty string gives an empty buffer.
        /// </summary>
        private void buildHexBuffer(String stringValue, char filler, int alignment)
        {
            bool containsOddDigits = stringValue.Length % 2 != 0;

            int length = stringValue.Length / 2;

            hexBuffer = new byte[length + (containsOddDigits ? 1 : 0)];

            String auxString;

            if (containsOddDigits)
            {
                if (alignment == RIGHT_ALIGNMENT)
                {
                    auxString = filler + stringValue;
                }
                else
                {
                    auxString = stringValue + filler;
                }

                length++;
            }
            else
            {
                auxString = stringValue;
            }

            for (int i = 0; i < length; i++)
            {
                // Convert.ToByte with base 16 throws FormatException on non-hex characters,
                // including a non-hex filler.
                hexBuffer[i] = Convert.ToByte(Utility.Substring(auxString, i * 2, i * 2 + 2), 16);
            }
        }
    }
}
