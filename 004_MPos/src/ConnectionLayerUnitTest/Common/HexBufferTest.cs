/*
 * Unit tests pin down how HexBuffer converts between unsigned big-endian byte arrays, integer
 * values and hexadecimal strings. Each test builds a fresh HexBuffer through one constructor
 * overload, then checks the result through getIntValue, getHexBuffer or getStringValue. The cases
 * cover zero, all-0xff boundary values, padding to a size with leading zeros, cutting longer
 * inputs, bytewise complement, and how an odd-length hex string is completed by a filler digit on
 * the left or right.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer.Common;
namespace ConnectionLayerUnitTest.Common {
    
    [TestClass()]
    public class HexBufferTest {

        [TestMethod()]
        public void testGetIntValueFromOneByteBuffer() {
            byte[] mainBuffer = {0x01};
            HexBuffer b = new HexBuffer(mainBuffer);
            // A one-byte buffer reads as that byte's unsigned value, so 0xff below gives 255 and
            // not -1.
            Assert.AreEqual(1L, b.getIntValue());
            // The same array is altered and a new HexBuffer built after each change, so the
            // assertion does not depend on whether the constructor keeps or copies the array.
            mainBuffer[0] = 0x00;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(0L, b.getIntValue());
            mainBuffer[0] = 0xff;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(255L, b.getIntValue());
        }

        [TestMethod()]
        public void testGetIntValueFromTwoBytesBuffer() {
            byte[] mainBuffer = { 0x01, 0x02 };
            HexBuffer b = new HexBuffer(mainBuffer);
            // Bytes are read big-endian: 0x01 * 256 + 0x02 = 258.
            Assert.AreEqual(258L, b.getIntValue());
            mainBuffer[0] = 0x00;
            mainBuffer[1] = 0x00;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(0L, b.getIntValue());
            mainBuffer[0] = 0xff;
            mainBuffer[1] = 0xff;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(65535L, b.getIntValue());
        }

        [TestMethod()]
        public void testGetIntValueFromThreeBytesBuffer() {
            byte[] mainBuffer = { 0x01, 0x02, 0x03 };
            HexBuffer b = new HexBuffer(mainBuffer);
            // 0x01 * 65536 + 0x02 * 256 + 0x03 = 66051.
            Assert.AreEqual(66051L, b.getIntValue());
            mainBuffer[0] = 0x00;
            mainBuffer[1] = 0x00;
            mainBuffer[2] = 0x00;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(0L, b.getIntValue());
            mainBuffer[0] = 0xff;
            mainBuffer[1] = 0xff;
            mainBuffer[2] = 0xff;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(16777215L, b.getIntValue());
        }

        [TestMethod()]
        public void testGetIntValueFromFourBytesBuffer() {
            byte[] mainBuffer = { 0x01, 0x02, 0x03, 0x04 };
            HexBuffer b = new HexBuffer(mainBuffer);
            Assert.AreEqual(16909060L, b.getIntValue());
            mainBuffer[0] = 0x00;
            mainBuffer[1] = 0x00;
            mainBuffer[2] = 0x00;
            mainBuffer[3] = 0x00;
            b = new HexBuffer(mainBuffer);
            Assert.AreEqual(0L, b.getIntValue());
            mainBuffer[0] = 0xff;
            mainBuffer[1] = 0xff;
            mainBuffer[2] = 0xff;
            mainBuffer[3] = 0xff;
            b = new HexBuffer(mainBuffer);
            // Four 0xff bytes give 4294967295, above the signed 32-bit range, which is why the
            // expected values are long literals.
            Assert.AreEqual(4294967295L, b.getIntValue());
        }

        [TestMethod()]
        public void testBuildHexBufferFromIntegerValue() {
            HexBuffer b = new HexBuffer(0L);
            // Zero yields one 0x00 byte rather than an empty array.
            CollectionAssert.AreEqual(new byte[] {0x00}, b.getHexBuffer());
            b = new HexBuffer(0x01L);
            CollectionAssert.AreEqual(new byte[] { 0x01 }, b.getHexBuffer());
            b = new HexBuffer(0xffL);
            CollectionAssert.AreEqual(new byte[] { 0xff }, b.getHexBuffer());
            b = new HexBuffer(0x100L);
            // Without a size the value takes the fewest bytes that hold it: 0x100 needs two,
            // 0xffff still fits in two, 0x10000 needs three.
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x00 }, b.getHexBuffer());
            b = new HexBuffer(0x102L);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x02 }, b.getHexBuffer());
            b = new HexBuffer(0xffffL);
            CollectionAssert.AreEqual(new byte[] { 0xff, 0xff }, b.getHexBuffer());
            b = new HexBuffer(0x10000L);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x00, 0x00 }, b.getHexBuffer());
            b = new HexBuffer(0x10203L);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x02, 0x03 }, b.getHexBuffer());
            b = new HexBuffer(0xffffffL);
            CollectionAssert.AreEqual(new byte[] { 0xff, 0xff, 0xff }, b.getHexBuffer());
            b = new HexBuffer(0x1000000L);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x00, 0x00, 0x00 }, b.getHexBuffer());
            b = new HexBuffer(0x1020304L);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x02, 0x03, 0x04 }, b.getHexBuffer());
            b = new HexBuffer(0xffffffffL);
            CollectionAssert.AreEqual(new byte[] { 0xff, 0xff, 0xff, 0xff }, b.getHexBuffer());

        }
        [TestMethod()]
        public void testBuildHexBufferWithFixedSizeFromIntegerValue() {
            HexBuffer b = new HexBuffer(1, 2);
            // The size argument pads on the left with 0x00: value 1 with size 2 gives 00 01.
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
            b = new HexBuffer(0x100, 2);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x00 }, b.getHexBuffer());
            b = new HexBuffer(0x10000, 2);
            // For an integer the size acts as a minimum: 0x10000 needs three bytes and keeps them
            // all even though size is 2.
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x00, 0x00 }, b.getHexBuffer());
            b = new HexBuffer(0x4, 8);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x04 }, b.getHexBuffer());
        }
        [TestMethod()]
        public void testBuildHexBufferWithFixedSizeFromBufferValue() {
            // A byte array shorter than the size is padded on the left with 0x00.
            HexBuffer b = new HexBuffer(new byte[] { 0x01 }, 2);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
            b = new HexBuffer(new byte[] { 0x00, 0x01 }, 2);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
            b = new HexBuffer(new byte[] { 0x00, 0x00, 0x01}, 2);
            // A longer array is cut to the size by keeping its rightmost bytes, here dropping the
            // leading 00 of 00 00 01; unlike the integer overload, the result is not longer than
            // the size.
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
        }
        [TestMethod()]
        public void testComplement() {
            HexBuffer b = new HexBuffer(1, 2);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
            // complement gives a HexBuffer whose bytes are the bitwise NOT of b's: 0x00 becomes
            // 0xff and 0x01 becomes 0xfe.
            HexBuffer m = b.complement();
            CollectionAssert.AreEqual(new byte[] { 0xff, 0xfe }, m.getHexBuffer());
        }
        [TestMethod()]
        public void testBuildHexBufferFromStringValue() {
            HexBuffer b = new HexBuffer("00");
            CollectionAssert.AreEqual(new byte[] {0x00 }, b.getHexBuffer());
            b = new HexBuffer("0102");
            // Each pair of hex digits becomes one byte, in order.
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x02 }, b.getHexBuffer());
        }
        [TestMethod()]
        public void testGetStringValue() {
            HexBuffer b = new HexBuffer(new byte[] { 0x01 });
            Assert.AreEqual("01", b.getStringValue());
            b = new HexBuffer(new byte[] { 0x01, 0x02 });
            Assert.AreEqual("0102", b.getStringValue());
            b = new HexBuffer(new byte[] { 0xab, 0xcd, 0xef});
            // getStringValue writes two uppercase hex digits per byte, so 0xab 0xcd 0xef reads
            // ABCDEF and 0x01 keeps its leading zero.
            Assert.AreEqual("ABCDEF", b.getStringValue());
        }
        [TestMethod()]
        public void testBuildHexBufferWithFixedSizeFromStringValue() {
            HexBuffer b = new HexBuffer("01", 2);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
            b = new HexBuffer("0001", 2);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
            // As with byte arrays, a string of three bytes with size 2 keeps the last two, 00 01.
            b = new HexBuffer("000001", 2);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01 }, b.getHexBuffer());
        }

        [TestMethod()]
        public void testBuildHexBufferFromStringValueWithDefaultFillingAndAlignment() {
            // An odd-length string is completed with a '0' digit on the right by default: "0"
            // becomes "00", and "010" becomes "0100", giving 01 00.
            HexBuffer b = new HexBuffer("0");
            CollectionAssert.AreEqual(new byte[] {0x00}, b.getHexBuffer());
            b = new HexBuffer("010");
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x00 }, b.getHexBuffer());
        }
        [TestMethod()]
        public void testBuildHexBufferFromStringValueWithExplicitFillingAndDefaultAlignment() {
            HexBuffer b = new HexBuffer("0", 'f');
            CollectionAssert.AreEqual(new byte[] { 0x0f }, b.getHexBuffer());
            // The filler replaces the default '0' and is still appended on the right: "010"
            // becomes "010f", giving 01 0f.
            b = new HexBuffer("010", 'f');
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x0f }, b.getHexBuffer());
        }
        [TestMethod()]
        public void testBuildHexBufferFromStringValueWithExplicitFillingAndAlignment() {
            // RIGHT_ALIGNMENT puts the filler on the left instead: "0" becomes "f0".
            HexBuffer b = new HexBuffer("0", 'f', HexBuffer.RIGHT_ALIGNMENT);
            CollectionAssert.AreEqual(new byte[] { 0xf0 }, b.getHexBuffer());
            b = new HexBuffer("010", 'f', HexBuffer.RIGHT_ALIGNMENT);
            // "010" becomes "f010", so the bytes are f0 10 and the original digits shift by one
            // nibble.
            CollectionAssert.AreEqual(new byte[] { 0xf0, 0x10 }, b.getHexBuffer());
        }
    } /* end class HexBufferTest */
}
