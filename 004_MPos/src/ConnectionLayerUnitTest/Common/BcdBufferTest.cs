/*
 * Unit tests pin down how BcdBuffer packs decimal digits two per byte and reads them back, for
 * integer, string and raw-byte inputs. Each case builds a buffer from a digit length, an optional
 * justification and an optional pad nibble, then checks the decoded int, the decoded string or the
 * packed bytes. Together the cases show that n digits take (n + 1) / 2 bytes, that justification
 * and padding act only on the spare nibble left by an odd length, and that values shorter than the
 * length get leading zero digits.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer.Common;

namespace ConnectionLayerUnitTest.Common
{
    /// <summary>
    /// MSTest runs each test method on its own, and every case builds a fresh buffer, so no state
    /// carries over between assertions.
    /// </summary>
    [TestClass]
    public class BcdBufferTest
    {

        /// <summary>
        /// The first argument counts digits, not bytes, so the same byte 0x12 yields 12 for two
        /// digits but a single digit for one. Justification picks which nibble that digit comes
        /// from.
        /// </summary>
        [TestMethod]
        public void testGetIntValueFromBcdBuffer()
        {
            BcdBuffer buff = new BcdBuffer(2, new byte[] { 0x12 });
            Assert.AreEqual(12, buff.getIntValue());

            buff = new BcdBuffer(2, new byte[] { 0x12 }, BcdBuffer.RIGHT_JUSTIFIED);
            Assert.AreEqual(12, buff.getIntValue());

            buff = new BcdBuffer(1, new byte[] { 0x12 });
            // With one digit and no justification argument, the high nibble is read, the same as a
            // left-justified reading, so 0x12 gives 1.
            Assert.AreEqual(1, buff.getIntValue());

            buff = new BcdBuffer(1, new byte[] { 0x12 }, BcdBuffer.RIGHT_JUSTIFIED);
            // Right justification skips the leading nibble, so 0x12 with one digit gives 2, the
            // low nibble.
            Assert.AreEqual(2, buff.getIntValue());

            buff = new BcdBuffer(3, new byte[] { 0x12, 0x30 });
            Assert.AreEqual(123, buff.getIntValue());

            buff = new BcdBuffer(3, new byte[] { 0x12, 0x30 }, BcdBuffer.RIGHT_JUSTIFIED);
            // Across the bytes 0x12 0x30, left justification reads the nibbles 1, 2, 3 and drops
            // the trailing 0. Right justification drops the leading 1 and reads 2, 3, 0, giving
            // 230.
            Assert.AreEqual(230, buff.getIntValue());
        }

        /// <summary>
        /// The expected arrays show that justification and the pad nibble matter only for odd digit
        /// lengths, where one nibble of the first or last byte is spare.
        /// </summary>
        [TestMethod]
        public void testBuildBcdBufferFromIntegerValue()
        {
            BcdBuffer buff;

            //test le = 2
            buff = new BcdBuffer(2, 12);
            // Two digits fill one byte exactly, so all four justification and pad variants below
            // expect the same 0x12.
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, 12, BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, 12, BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, 12, BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            //test le = 3
            buff = new BcdBuffer(3, 123);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x30 }, buff.getBcdBuffer());

            buff = new BcdBuffer(3, 123, BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            // Left justification puts the spare nibble last. With pad 0x0f it becomes F, so 123
            // packs as 0x12 0x3F instead of 0x12 0x30.
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x3F }, buff.getBcdBuffer());

            buff = new BcdBuffer(3, 123, BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(3, 123, BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            // Right justification moves the spare nibble to the front: 0x01 0x23 unpadded, 0xF1
            // 0x23 with pad 0x0f.
            CollectionAssert.AreEqual(new byte[] { 0xf1, 0x23 }, buff.getBcdBuffer());

            //test le = 4
            buff = new BcdBuffer(4, 1234);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 1234, BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 1234, BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 1234, BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 123);
            // Given four digits, 123 becomes 0123. The missing whole digit is filled with zero,
            // not with the pad nibble, so every variant below still expects 0x01 0x23.
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 123, BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 123, BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, 123, BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());


            //test le = 5  
            buff = new BcdBuffer(5, 123);
            // Five digits need three bytes. Here 123 becomes 00123, and left justification appends
            // the spare nibble, giving the nibbles 0,0,1,2,3,0.
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x12, 0x30 }, buff.getBcdBuffer());

            buff = new BcdBuffer(5, 123, BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x12, 0x3F }, buff.getBcdBuffer());

            buff = new BcdBuffer(5, 123, BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(5, 123, BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            // Only the leading spare nibble takes the pad F. The zero digits that widen 123 to
            // 00123 stay 0, giving 0xF0 0x01 0x23.
            CollectionAssert.AreEqual(new byte[] { 0xf0, 0x01, 0x23 }, buff.getBcdBuffer());


            //test le = 6
            buff = new BcdBuffer(6, 123);
            // Six digits leave no spare nibble, so all four variants expect 000123, packed as 0x00
            // 0x01 0x23.
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(6, 123, BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(6, 123, BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(6, 123, BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

        }

        /// <summary>
        /// Encoding from a string is expected to give exactly the bytes the integer constructor
        /// gives for the same digits. Each case mirrors one in the integer test, including padding
        /// and zero extension.
        /// </summary>
        [TestMethod]
        public void testBuildBcdBufferFromStringValue()
        {
            BcdBuffer buff;

            //test le = 2
            buff = new BcdBuffer(2, "12");
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, "12", BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, "12", BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, "12", BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12 }, buff.getBcdBuffer());

            //test le = 3
            buff = new BcdBuffer(3, "123");
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x30 }, buff.getBcdBuffer());

            buff = new BcdBuffer(3, "123", BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x3F }, buff.getBcdBuffer());

            buff = new BcdBuffer(3, "123", BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(3, "123", BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0xf1, 0x23 }, buff.getBcdBuffer());

            //test le = 4
            buff = new BcdBuffer(4, "1234");
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "1234", BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "1234", BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "1234", BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x12, 0x34 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "123");
            // The string "123" is shorter than four digits. Like the integer 123, it gets a
            // leading zero digit rather than a pad nibble.
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "123", BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "123", BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(4, "123", BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x01, 0x23 }, buff.getBcdBuffer());


            //test le = 5           
            buff = new BcdBuffer(5, "123");
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x12, 0x30 }, buff.getBcdBuffer());

            buff = new BcdBuffer(5, "123", BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x12, 0x3F }, buff.getBcdBuffer());

            buff = new BcdBuffer(5, "123", BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(5, "123", BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            // The pad nibble F fills only the first half of the first byte. The zero digit after
            // it, added to reach five digits, stays 0.
            CollectionAssert.AreEqual(new byte[] { 0xf0, 0x01, 0x23 }, buff.getBcdBuffer());


            //test le = 6
            buff = new BcdBuffer(6, "123");
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(6, "123", BcdBuffer.LEFT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(6, "123", BcdBuffer.RIGHT_JUSTIFIED);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

            buff = new BcdBuffer(6, "123", BcdBuffer.RIGHT_JUSTIFIED, 0x0f);
            CollectionAssert.AreEqual(new byte[] { 0x00, 0x01, 0x23 }, buff.getBcdBuffer());

        }

        /// <summary>
        /// Decoding to a string keeps leading zeros that an int decode would lose, and it follows
        /// the same nibble-selection rules as getIntValue.
        /// </summary>
        [TestMethod]
        public void testGetStringValueFromBcdBuffer()
        {
            BcdBuffer buff = new BcdBuffer(2, new byte[] { 0x12 });
            Assert.AreEqual("12", buff.getStringValue());

            buff = new BcdBuffer(1, new byte[] { 0x12 });
            // One digit with the default justification keeps only the high nibble, giving "1".
            Assert.AreEqual("1", buff.getStringValue());

            buff = new BcdBuffer(3, new byte[] { 0x12, 0x30 });
            Assert.AreEqual("123", buff.getStringValue());

            buff = new BcdBuffer(3, new byte[] { 0x12, 0x30 }, BcdBuffer.RIGHT_JUSTIFIED);
            Assert.AreEqual("230", buff.getStringValue());

            buff = new BcdBuffer(4, new byte[] { 0x12, 0x34 });
            Assert.AreEqual("1234", buff.getStringValue());

            buff = new BcdBuffer(4, new byte[] { 0x01, 0x23 });
            // The leading zero nibble of 0x01 survives as a character, so four digits read back as
            // "0123", not "123".
            Assert.AreEqual("0123", buff.getStringValue());
        }

        /// <summary>
        /// Nibbles above 9 are not rejected when decoding to a string. Each nibble is written as an
        /// uppercase hex character, so 0xD2 reads as "D2".
        /// </summary>
        [TestMethod]
        public void testGetStringValueFromBcdBufferWithHexDigit()
        {
            BcdBuffer buff = new BcdBuffer(2, new byte[] { 0xD2 });
            Assert.AreEqual("D2", buff.getStringValue());

            buff = new BcdBuffer(2, new byte[] { 0x1D });
            Assert.AreEqual("1D", buff.getStringValue());

            buff = new BcdBuffer(1, new byte[] { 0xD2 });
            // With one digit only the high nibble D is kept, the same left-first reading used for
            // decimal digits.
            Assert.AreEqual("D", buff.getStringValue());
        }

        /// <summary>
        /// The string constructor accepts hex letters as nibble values, the reverse of the decoding
        /// test above, so "D2" packs to 0xD2 and "1D" to 0x1D.
        /// </summary>
        [TestMethod]
        public void testBuildBcdBufferFromStringValueWithHexDigit()
        {
            BcdBuffer buff;

            buff = new BcdBuffer(2, "D2");
            CollectionAssert.AreEqual(new byte[] { 0xD2 }, buff.getBcdBuffer());

            buff = new BcdBuffer(2, "1D");
            CollectionAssert.AreEqual(new byte[] { 0x1D}, buff.getBcdBuffer());
        }
    }
}
