/*
 * Static helpers shared across the connection layer: lock-guarded flags for software-update state,
 * a reflection lookup for a method marked with an attribute, and conversions among strings, hex
 * text, big-endian integers and padded byte buffers. The numeric helpers treat byte arrays as
 * big-endian unsigned numbers. The buffer helpers pad or trim at the front, so the value stays
 * right-aligned.
 */
using System;
using System.Linq;
using System.Text;
using System.Security;
using System.Reflection;
using System.Threading;
using MPos.ConnectionLayer.Common;

namespace MPos.ConnectionLayer.Common
{
    public static class Utility
    {
        public static Mutex mut = new Mutex();
        public static bool swUpdateBgRunning = false;
        public static bool swPerformRunning = false;
        /// <summary>
        /// Guards both software-update flags in the get and set accessors below.
        /// </summary>
        private static Object obj_lock = new Object();
        public static Object op_lock = new Object();
        public static int timeoutswupdate=60000;

        public static void set_swUpdateBgRunning(bool value)
        {
            lock (obj_lock)
            {
                swUpdateBgRunning = value;
            }
        }

        public static void set_swPerformRunning(bool value)
        {
            lock (obj_lock)
            {
                swPerformRunning = value;
            }
        }

        public static bool get_swUpdateBgRunning()
        {
            lock (obj_lock)
            {
                return swUpdateBgRunning;
            }
        }

        public static bool get_swPerformRunning()
        {
            lock (obj_lock)
            {
                return swPerformRunning;
            }
        }


        public static MethodInfo findMethodWithAnnotation(Type attributeType, Object obj)
        {
            // GetMethods returns only public methods, and attributes declared on inherited members
            // are ignored. When several methods match, the first one reflection returns wins, and
            // that order is not guaranteed. Returns null when none match.
            var methods = from m in obj.GetType().GetMethods()
                          where m.IsDefined(attributeType, false)
                          select m;
            MethodInfo[] foundMethods = methods.ToArray();
            if (foundMethods != null && foundMethods.Length != 0)
            {
                return foundMethods[0];
            }
            return null;
        }

        public static byte[] stringToByteArray(String str)
        {
            // GetBytes on a new UTF8Encoding writes no byte-order mark.
            return new UTF8Encoding().GetBytes(str);
        }

        public static string byteArrayToString(byte[] array)
        {
            return System.Text.Encoding.UTF8.GetString(array);
        }

        public static String byteArrayToHexString(byte[] array)
        {
            string asciiHexArray = "";

            if (array != null)
            {
                asciiHexArray += "[";
                for (int i = 0; i < array.Length; i++)
                {
                    // Format X adds no zero padding, so { 0x0A, 0xFF } becomes "[ A FF ]".
                    asciiHexArray += String.Format(" {0:X}", array[i]);
                }
                asciiHexArray += " ]";
            }
            else
            {
                asciiHexArray += "null";
            }

            return asciiHexArray;
        }

        /// <summary>
        /// fromIndex is inclusive and toIndex exclusive. Each byte gives two uppercase digits, so {
        /// 0x0A } gives "0A".
        /// </summary>
        public static String byteArrayToAsciiHex(byte[] array, int fromIndex, int toIndex)
        {
            StringBuilder asciiHexValue = new StringBuilder();

            for (int i = fromIndex; i < toIndex; ++i)
            {
                asciiHexValue.Append(byteToHighNibble(array[i]));
                asciiHexValue.Append(byteToLowNibble(array[i]));
            }
            return asciiHexValue.ToString();
        }

        public static String byteArrayToAsciiHex(byte[] array)
        {
            return byteArrayToAsciiHex(array, 0, array.Length);
        }

        public static char byteToLowNibble(byte b)
        {
            return nibbleToChar(b & 0xF);
        }

        public static char byteToHighNibble(byte b)
        {
            return nibbleToChar((b & 0xF0) >> 4);
        }

        /// <summary>
        /// Expects 0 to 15 and maps 10 to 15 onto 'A' to 'F'.
        /// </summary>
        public static char nibbleToChar(int nibbleValue)
        {
            char ch;
            if (nibbleValue > 9)
            {
                ch = (char)(nibbleValue - 10 + 'A');
            }
            else
            {
                ch = (char)(nibbleValue + '0');
            }
            return ch;
        }

        public static byte[] buildByteArrayFromAsciiHexValue(String asciiHexValue)
        {
            CLBuffer output = new CLBuffer(1024 * 16);
            StringBuilder buffer = new StringBuilder();

            for (int charIdx = 0; charIdx < asciiHexValue.Length; charIdx++)
            {

                // Each even index starts a new pair and each odd index completes and converts it;
                // a non-hex character makes Convert.ToInt32 throw FormatException.
                if (charIdx % 2 == 0)
                {
                    buffer.Remove(0, buffer.Length);
                }

                buffer.Append(asciiHexValue[charIdx]);

                if (charIdx % 2 == 1)
                {
                    output.appendByte((byte)Convert.ToInt32(buffer.ToString(), 16));
                }
            }

            // An odd final digit becomes the high nibble of one last byte, so "ABC" gives { 0xAB,
            // 0xC0 }.
            if ((asciiHexValue.Length % 2) != 0)
            {
                output.appendByte((byte)(Convert.ToInt32(asciiHexValue[asciiHexValue.Length - 1].ToString(), 16) << 4));
            }

            return output.getDataBuffer();
        }

        /// <summary>
        /// Big-endian output: 258 in 2 bytes gives { 0x01, 0x02 }. Bytes above the given length are
        /// dropped; a negative value is written as its 32-bit two's complement.
        /// </summary>
        public static byte[] buildByteArrayFromNumericValue(int numericValue, int length)
        {
            byte[] buffer = new byte[length];
            uint unsignedValue = (uint)numericValue;
            //numeric value written from the most significant byte to the least significant byte 
            for (int i = length - 1; i >= 0; i--)
            {
                buffer[i] = (byte)(unsignedValue % 256);
                unsignedValue /= 256;
            }
            return buffer;
        }

        public static int buildIntegerValueFromByteArray(byte[] numericFieldByteArray)
        {
            int fieldLength = numericFieldByteArray.Length;
            int modulus = 1;
            int integerValue = 0;
            //byte array is read from the most significant byte to the least significant byte
            for (int idx = fieldLength - 1; idx >= 0; idx--)
            {
                int tmpValue = numericFieldByteArray[idx];
                integerValue += modulus * tmpValue;
                modulus *= 256;
            }
            return integerValue;
        }

        public static String buildNumericStringValueFromIntegerValue(int integerValue, int baseValue)
        {
            // Base 16 gives unpadded uppercase hex and any other base gives decimal, so 255
            // becomes "FF" or "255".
            return String.Format(baseValue == 16 ? "{0:X}" : "{0:d}", integerValue);
        }

        public static String buildNumericStringValueFromByteArray(Byte[] numericFieldByteArray, int baseValue)
        {
            return buildNumericStringValueFromIntegerValue(buildIntegerValueFromByteArray(numericFieldByteArray), baseValue);
        }

        public static String padStringToLength(String stringToPad, int finalLength)
        {
            // Pads on the right with spaces; a string already at or beyond finalLength is returned
            // unchanged.
            for (int i = stringToPad.Length; i < finalLength; i++)
            {
                stringToPad += " ";
            }
            return stringToPad;
        }

        public static Boolean byteTobool(int byteValue)
        {
            return byteValue != 0 ? true : false;
        }

        public static byte boolToByte(Boolean boolValue)
        {
            return (byte)(boolValue ? 1 : 0);
        }


        /// <summary>
        /// Keeps the bytes from the first non-padding byte onward, but never fewer than size. { 0,
        /// 0, 0, 5 } with size 2 and padding 0 gives { 0, 5 }, while { 1, 2, 3 } with size 2 is
        /// returned whole, longer than size.
        /// </summary>
        public static byte[] suppressLeadingZeroesFromBuffer(byte[] buffer, int size, byte padding)
        {
            int actualLength = actualLengthOfBuffer(buffer, padding);

            int newBufferSize = Math.Max(actualLength, size);

            byte[] newBuffer = new byte[newBufferSize];

            Array.Copy(buffer, buffer.Length - newBufferSize, newBuffer, 0, newBufferSize);

            return newBuffer;
        }

        /// <summary>
        /// Counts the bytes from the first one that differs from padding through to the end; a
        /// buffer of all padding gives 0.
        /// </summary>
        private static int actualLengthOfBuffer(byte[] buffer, byte padding)
        {
            int actualBufferLength = buffer.Length;
            for (; actualBufferLength > 0; actualBufferLength--)
            {
                if (buffer[buffer.Length - actualBufferLength] != padding)
                {
                    break;
                }
            }
            return actualBufferLength;
        }

        public static byte[] addLeadingZeroesToBuffer(byte[] buffer, int size, byte padding)
        {
            // Right-aligns buffer in size bytes filled with padding, so { 5 } with size 3 gives {
            // 0, 0, 5 }. A buffer longer than size makes Array.Copy throw.
            byte[] newBuffer = new byte[size];
            newBuffer.ArrayFill(padding);
            Array.Copy(buffer, 0, newBuffer, size - buffer.Length, buffer.Length);
            return newBuffer;
        }

        public static byte[] resizeBuffer(byte[] buffer, int size, byte padding)
        {
            if (buffer.Length < size)
            {
                return addLeadingZeroesToBuffer(buffer, size, padding);
            }
            else if (buffer.Length > size)
            {
                return suppressLeadingZeroesFromBuffer(buffer, size, padding);
            }
            else
            {
                return buffer;
            }
        }

        /// <summary>
        /// end is exclusive. An empty source yields a zero-filled array of end minus start bytes,
        /// with no copy.
        /// </summary>
        public static byte[] ArrayCopyOfRange(byte[] src, int start, int end)
        {
            int len = end - start;
            byte[] dest = new byte[len];
            if (src.Length > 0)
            {
                Array.Copy(src, start, dest, 0, len);
            }
            return dest;
        }

        public static void ArrayFill<T>(this T[] originalArray, T with)
        {
            for (int idx = 0; idx < originalArray.Length; idx++)
            {
                originalArray[idx] = with;
            }
        }

        /// <summary>
        /// Takes a Java-style exclusive end and converts it to String.Substring's start-and-length
        /// form.
        /// </summary>
        public static string Substring(string s, int start, int end)
        {
            return s.Substring(start, end - start);
        }
    }
}
