/*
 * Unit tests that pin down the BER-TLV codec in BerTlv. parse turns a byte array into an array of
 * TlvDataObject, append writes one or more objects into a CLBuffer, and sizeOf and lookForTag work
 * on arrays of objects. Each test builds a fresh BerTlv, so no state carries from one case to the
 * next. The parsing tests cover tags spread over up to four bytes, short and long lengths, and
 * nested values. The appending tests check the length encoding at each boundary from 0 to 90000
 * bytes, plus string, numeric and compound values. Freshly built expected objects must equal
 * parsed ones, so TlvDataObject equality has to compare contents.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer.Common;
using MPos.ConnectionLayer.Ber;

namespace ConnectionLayerUnitTest.Ber
{

    [TestClass]
    public class BerTest
    {
        /// <summary>
        /// Returns the given tag and length bytes followed by valueLength zero bytes, since a new
        /// array is zero-filled. This matches a value built as new byte[n], so the large cases need
        /// no literal data.
        /// </summary>
        private byte[] buildDataBuffer(byte[] tagLengthBuffer, int valueLength)
        {
            byte[] tlvDataBuffer = new byte[valueLength + tagLengthBuffer.Length];
            System.Array.Copy(tagLengthBuffer, 0, tlvDataBuffer, 0, tagLengthBuffer.Length);
            return tlvDataBuffer;
        }

        [TestMethod]
        public void testNoTagFoundOnParsing()
        {
            // Empty input must give an empty array rather than null or an error.
            byte[] tlvData = { };
            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[0], tags);
        }

        #region parsing
        [TestMethod]
        public void testParseTagIdWithinLeadingOctetAndShortFormLengthEqualsToZero()
        {
            // The low five bits of 0xC3 are not all set, so the tag ends at the first byte, and
            // length 0x00 gives an empty value.
            byte[] tlvData = { 0xC3, 0x00 };
            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xC3 }, new byte[0]) }, tags);
        }
        [TestMethod]
        public void testParseTagIdWithinOneSubsequentOctetAndShortFormLengthEqualsToZero()
        {
            // 0xDF has its low five bits all set, so the tag goes on; 0x59 has its top bit clear,
            // which ends the tag at two bytes.
            byte[] tlvData = { 0xDF, 0x59, 0x00 };

            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xDF, 0x59 }, new byte[0]) }, tags);
        }
        [TestMethod]
        public void testParseTagIdWithinTwoSubsequentOctetsAndShortFormLengthEqualsToZero()
        {
            // 0x80 has its top bit set and so continues the tag, and 0x7F closes it, giving a
            // three-byte tag.
            byte[] tlvData = { 0xDF, 0x80, 0x7F, 0x00 };

            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xDF, 0x80, 0x7F }, new byte[0]) }, tags);
        }
        [TestMethod]
        public void testParseTagIdWithinThreeSubsequentOctetsAndShortFormLengthEqualsToZero()
        {
            // Two continuation bytes, 0x80 and 0x81, before the closing 0x7F give a four-byte tag.
            byte[] tlvData = { 0xDF, 0x80, 0x81, 0x7F, 0x00 };

            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xDF, 0x80, 0x81, 0x7F }, new byte[0]) }, tags);
        }
        [TestMethod]
        public void testParseMoreTlvDataObjects()
        {
            // Objects laid back to back must come out as separate elements, in input order.
            byte[] tlvData = { 0xC3, 0x00, 0xC4, 0x00 };

            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xC3 }, new byte[0]), new TlvDataObject(new byte[] { 0xC4 }, new byte[0]) }, tags);
        }

        [TestMethod]
        public void testParseTagIdWithinLeadingOctetAndShortFormLengthEqualsTo1()
        {
            // Short-form length 0x01 takes exactly one value byte.
            byte[] tlvData = { 0xC3, 0x01, 0xFF };
            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xC3 }, new byte[] { 0xFF }) }, tags);
        }
        [TestMethod]
        public void testParseTagIdWithinLeadingOctetAndLongFormLengthEqualsTo256()
        {

            // In the long form, 0x82 says two length bytes follow, and 0x01 0x00 is 256.
            byte[] tagLengthBuffer = { 0xC3, 0x82, 0x01, 0x00 };
            byte[] tlvData = buildDataBuffer(tagLengthBuffer, 256);

            BerTlv berTlv = new BerTlv();

            TlvDataObject[] tags = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xC3 }, new byte[256]) }, tags);
        }
        [TestMethod]
        public void testParseCompoundTagValue()
        {
            // 0xFF has the constructed bit 0x20 set, so its 0x15 = 21 value bytes are parsed as
            // children. The first child takes 2 tag + 1 length + 11 value bytes, the second 2 + 1
            // + 4, and 14 + 7 = 21. Each expected string must match its value bytes one byte per
            // character.
            byte[] tlvData = { 0xFF, 0x0B, 0x15, 0xDF, 0x03, 0x0B, 0x44, 0x57, 0x45, 0x41, 0x42, 0x49, 0x32, 0x2D, 0x31, 0x30, 0x30, 0xDF, 0x04, 0x04, 0x32, 0x30, 0x32, 0x42 };
            BerTlv berTlv = new BerTlv();

            TlvDataObject[] compoundTlvValue = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xFF, 0x0B },
            new TlvDataObject[] { new TlvDataObject(new byte[] { 0xDF, 0x03 }, "DWEABI2-100"),
                                    new TlvDataObject(new byte[] { 0xDF, 0x04 }, "202B")
                                })
            }, compoundTlvValue);
        }
        [TestMethod]
        public void testParseAnotherCompoundTagValue()
        {
            // 0xBF is constructed, with a four-byte tag that ends at 0x00. Its length 0x0D = 13
            // covers the 8-byte first child and the 5-byte second child. Both children start with
            // 0x9F, which lacks the constructed bit, so their values stay raw bytes.
            byte[] tlvData = { 0xBF, 0x86, 0x81, 0x00, 0x0D, 0x9F, 0x82, 0x01, 0x04, 0x00, 0x02, 0x00, 0x00, 0x9F, 0x82, 0x02, 0x01, 0x30 };
            BerTlv berTlv = new BerTlv();
            TlvDataObject[] compoundTlvValue = berTlv.parse(tlvData);
            CollectionAssert.AreEqual(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xBF, 0x86, 0x81, 0x00 }, new TlvDataObject[] { new TlvDataObject(new byte[] { 0x9F, 0x82, 0x01 }, new byte[] { 0x00, 0x02, 0x00, 0x00 }), new TlvDataObject(new byte[] { 0x9F, 0x82, 0x02 }, new byte[] { 0x30 }) }) }, compoundTlvValue);
            // A second parse of the same bytes is equal, so it hashes alike and a set keeps one.
            TlvDataObject again = new BerTlv().parse((byte[])tlvData.Clone())[0];
            // The cloned input gives separate arrays, so equal hashes show that the hash is taken
            // from contents, not from array identity.
            Assert.AreEqual(compoundTlvValue[0].GetHashCode(), again.GetHashCode());
            Assert.AreEqual(1, new System.Collections.Generic.HashSet<TlvDataObject> { compoundTlvValue[0], again }.Count);
        }
        #endregion

        #region appending
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndShortFormLengthEqualsToZero()
        {
            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[0]));
            // A zero-length value still writes the length byte 0x00.
            CollectionAssert.AreEqual(new byte[] { 0xC3, 0x00 }, clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndShortFormLengthEqualsTo1()
        {
            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[] { 0xFF }));
            CollectionAssert.AreEqual(new byte[] { 0xC3, 0x01, 0xFF }, clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndShortFormLengthEqualsTo127()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // 127 is the largest length that fits the short form, as 0x7F.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[127]));
            byte[] tagLengthBuffer = { 0xC3, 0x7F };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 127), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndLongFormLengthEqualsTo128()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // 128 needs the long form: 0x81 for one length byte, then 0x80.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[128]));
            byte[] tagLengthBuffer = { 0xC3, 0x81, 0x80 };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 128), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndLongFormLengthEqualsTo255()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // 255 is the largest one-byte long form, 0x81 0xFF.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[255]));
            byte[] tagLengthBuffer = { 0xC3, 0x81, 0xFF };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 255), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndLongFormLengthEqualsTo256()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // 256 moves to two length bytes: 0x82 0x01 0x00.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[256]));
            byte[] tagLengthBuffer = { 0xC3, 0x82, 0x01, 0x00 };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 256), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndLongFormLengthEqualsTo65535()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // 65535 is the top of the two-byte form: 0x82 0xFF 0xFF.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[65535]));
            byte[] tagLengthBuffer = { 0xC3, 0x82, 0xFF, 0xFF };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 65535), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndLongFormLengthEqualsTo65536()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // 65536 needs three length bytes: 0x83 0x01 0x00 0x00.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[65536]));
            byte[] tagLengthBuffer = { 0xC3, 0x83, 0x01, 0x00, 0x00 };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 65536), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithinLeadingOctetAndLongFormLengthEqualsTo90000()
        {

            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xC3 }, new byte[90000]));
            // 90000 = 0x015F90, that is 1 × 65536 + 0x5F90 (24464), written as three bytes after
            // 0x83.
            byte[] tagLengthBuffer = { 0xC3, 0x83, 0x01, 0x5F, 0x90 };
            CollectionAssert.AreEqual(buildDataBuffer(tagLengthBuffer, 90000), clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithAnsDataValue()
        {
            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // The 13-character string gives length 0x0D and one value byte per character.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xDF, 0x32 }, "C01A901010001"));
            CollectionAssert.AreEqual(new byte[] { 0xDF, 0x32, 0x0D, 0x43, 0x30, 0x31, 0x41, 0x39, 0x30, 0x31, 0x30, 0x31, 0x30, 0x30, 0x30, 0x31 }, clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendCompundTagValue()
        {
            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // The expected bytes are the same ones testParseCompoundTagValue parses, so the two
            // tests together check the round trip for nested values.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0xFF, 0x0B },
            new TlvDataObject[] { new TlvDataObject(new byte[] { 0xDF, 0x03 }, "DWEABI2-100"),
                                    new TlvDataObject(new byte[] { 0xDF, 0x04 }, "202B")
                                }));

            CollectionAssert.AreEqual(new byte[] { 0xFF, 0x0B, 0x15, 0xDF, 0x03, 0x0B, 0x44, 0x57, 0x45, 0x41, 0x42, 0x49, 0x32, 0x2D, 0x31, 0x30, 0x30, 0xDF, 0x04, 0x04, 0x32, 0x30, 0x32, 0x42 }, clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendTagIdWithNumericDataValue()
        {


            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // With arguments 22 and 2, the value is expected as the single byte 0x22, one decimal
            // digit per nibble, so the length byte is 0x01.
            berTlv.append(clBuffer, new TlvDataObject(new byte[] { 0x9F, 0x35 }, 22, 2));

            CollectionAssert.AreEqual(new byte[] { 0x9F, 0x35, 0x01, 0x22 }, clBuffer.getDataBuffer());
        }
        [TestMethod]
        public void testAppendMoreTagsValue()
        {


            BerTlv berTlv = new BerTlv();
            CLBuffer clBuffer = new CLBuffer();
            // Appending an array writes the objects one after another, in array order.
            berTlv.append(clBuffer, new TlvDataObject[] { new TlvDataObject(new byte[] { 0xC3 }, new byte[] { 0xFF }),
                                                        new TlvDataObject( new byte[]{0xD3 }, new byte[]{ 0xFF })});

            CollectionAssert.AreEqual(new byte[] { 0xC3, 0x01, 0xFF, 0xD3, 0x01, 0xFF }, clBuffer.getDataBuffer());
        }

        [TestMethod]
        public void testGetSizeOfTagsArray()
        {
            BerTlv berTlv = new BerTlv();

            // Each object takes 1 tag + 1 length + 1 value byte, so two objects give 6, the same
            // count append writes for them.
            int sizeOfTagsArray = berTlv.sizeOf(new TlvDataObject[] { new TlvDataObject(new byte[] { 0xC3 }, new byte[] { 0xFF }),
                                                        new TlvDataObject( new byte[]{0xD3 }, new byte[]{ 0xFF })});

            Assert.AreEqual(6,sizeOfTagsArray );
        }

        #endregion

        [TestMethod]
        public void testLookForTlvDataObject()
        {


            BerTlv berTlv = new BerTlv();
            TlvDataObject tlvDataObject1 = new TlvDataObject(new byte[] { 0xC3 }, new byte[] { 0x01 });
            TlvDataObject tlvDataObject2 = new TlvDataObject(new byte[] { 0xDF,0x1F }, new byte[] { 0x02 });
            TlvDataObject [] tags = new TlvDataObject[] { tlvDataObject1,
                                                            tlvDataObject2};
            // A new array is passed as the key, so the match must be on the tag's contents; the
            // stored object with those bytes comes back.
            Assert.AreEqual(tlvDataObject2,berTlv.lookForTag(tags, new byte[]{0xDF,0x1F}));
        }


        [TestMethod]
        public void testGetAnsDataValueFromTlvDataObject()
        {
            // A string stored through the constructor must read back unchanged.
            Assert.AreEqual("C01A901010001", new TlvDataObject(new byte[] { 0xDF, 0x32 }, "C01A901010001").getAnsValue());
        }
        [TestMethod]
        public void testGetNumericDataValueFromTlvDataObject()
        {
            // Reading back with 2 must return 22, the inverse of the encoding checked in
            // testAppendTagIdWithNumericDataValue.
            Assert.AreEqual(22,new TlvDataObject(new byte[] { 0x9F, 0x35 }, 22, 2).getNumericValue(2));
        }
    }
}
