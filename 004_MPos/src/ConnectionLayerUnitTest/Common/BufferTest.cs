/*
 * Unit tests that fix how CLBuffer behaves as a byte array with a movable cursor, the data block
 * pointer. Each test builds its own buffer from a byte array, sometimes with spare capacity. It
 * then moves the pointer, reads, inserts, appends, overwrites, fills or deletes, and checks the
 * size, the pointer position and the contents. Reads and writes move the pointer past the bytes
 * they touch, so most tests call setDataBlockPointer(0) before reading the whole buffer back. No
 * state is shared between test methods.
 */
using Microsoft.VisualStudio.TestTools.UnitTesting;
using MPos.ConnectionLayer.Common;

namespace ConnectionLayerUnitTest.Common {
    [TestClass]
    public class BufferTest {
        [TestMethod]
        public void testReadDataBlock() {
            // The pointer starts at 0 on a fresh three-byte buffer, so both the size and the bytes
            // left are 3 before any read.
            CLBuffer b = new CLBuffer (new byte[] { 0x01, 0x02, 0x03 });
            Assert.AreEqual (0, b.getDataBlockPointer ());
            Assert.AreEqual (3, b.getSize ());
            Assert.AreEqual (3, b.leftDataBytes ());
            // Reading 2 returns the first two bytes and moves the pointer to 2, leaving 3 - 2 = 1
            // byte, which the next read of 1 consumes to reach the end at 3.
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
            Assert.AreEqual (1, b.leftDataBytes ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            CollectionAssert.AreEqual (new byte[]{ 0x03 }, b.readDataBlock (1));
            Assert.AreEqual (3, b.getDataBlockPointer ());
        }
        [TestMethod]
        public void testSetDataBlockPointer() {
            CLBuffer b = new CLBuffer (new byte[] { 0x01, 0x02, 0x03 });
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
            Assert.AreEqual (2, b.getDataBlockPointer ());
            // Moving the pointer back lets bytes already read be read again: from 1, a read of 2
            // yields indexes 1 and 2.
            b.setDataBlockPointer (1);
            Assert.AreEqual (1, b.getDataBlockPointer ());
            CollectionAssert.AreEqual (new byte[]{ 0x02, 0x03 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testTryToReadMoreBytesThanLeft() {
            CLBuffer b = new CLBuffer (new byte[] { 0x01, 0x02, 0x03 });
            // A request longer than what remains is clipped rather than failing: asking for 4 of 3
            // bytes returns all 3 and stops the pointer at the size.
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x03 }, b.readDataBlock (4));
            Assert.AreEqual (3, b.getDataBlockPointer ());
        }
        [TestMethod]
        public void testTryToReadWithNoBytesLeft() {
            CLBuffer b = new CLBuffer (new byte[]{ });
            Assert.AreEqual (0, b.getDataBlockPointer ());
            // On an empty buffer a read returns an empty array, not null, and the pointer stays at
            // 0.
            CollectionAssert.AreEqual (new byte[]{ }, b.readDataBlock (1));
        }
        [TestMethod]
        public void testInsertDataBlock() {
            CLBuffer b = new CLBuffer (new byte[]{ });
            Assert.AreEqual (0, b.getSize ());
            Assert.AreEqual (0, b.getDataBlockPointer ());
            // Inserting places the bytes at the pointer and moves the pointer past them, so the
            // pointer is 1 afterwards and must be reset to 0 to read the byte back.
            b.insertDataBlock (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            Assert.AreEqual (1, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01 }, b.readDataBlock (1));
        }
        [TestMethod]
        public void testInsertMoreDataBlocks() {
            CLBuffer b = new CLBuffer (new byte[]{ });
            Assert.AreEqual (0, b.getSize ());
            b.insertDataBlock (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            Assert.AreEqual (1, b.getDataBlockPointer ());
            // Consecutive inserts therefore land in order: the second byte goes at pointer 1,
            // after the first.
            b.insertDataBlock (new byte[]{ 0x02 });
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testInsertDataBlockAtTheBottomOfTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // A pointer equal to the size is allowed and marks the end, so an insert here acts
            // like an append.
            b.setDataBlockPointer (1);
            b.insertDataBlock (new byte[]{ 0x02 });
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testAppendDataBlockToTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // appendDataBlock adds at the end and moves the pointer to the new size, 2, even
            // though it was at 0 before.
            b.appendDataBlock (new byte[]{ 0x02 });
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testAppendEmptyDataBlockToTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // An empty block leaves the size at 1, but the pointer still moves to the end, 1.
            b.appendDataBlock (new byte[] { });
            Assert.AreEqual (1, b.getSize ());
            Assert.AreEqual (1, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01 }, b.readDataBlock (1));
        }
        [TestMethod]
        public void testInsertDataBlockAtTheTopOfTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x02 });
            Assert.AreEqual (1, b.getSize ());
            // Inserting at pointer 0 pushes the existing byte right; the pointer ends at 1, the
            // inserted length, not at the end of the buffer.
            b.insertDataBlock (new byte[]{ 0x01 });
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (1, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testInsertDataBlockInTheMiddleOfTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x03 });
            Assert.AreEqual (2, b.getSize ());
            b.setDataBlockPointer (1);
            // With the pointer at 1, between 0x01 and 0x03, inserting 0x02 shifts 0x03 to index 2
            // and leaves the pointer at 1 + 1 = 2.
            b.insertDataBlock (new byte[]{ 0x02 });
            Assert.AreEqual (3, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x03 }, b.readDataBlock (3));
        }
        [TestMethod]
        public void testOverwriteDataBlockInTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            b.setDataBlockPointer (1);
            // Overwrite replaces bytes in place from the pointer, keeping the size at 3 and moving
            // the pointer one past the written byte.
            b.overwriteDataBlock (new byte[]{ 0x04 });
            Assert.AreEqual (3, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x04, 0x03 }, b.readDataBlock (3));
        }
        [TestMethod]
        public void testOverwriteDataBlockOverlappingTheEndOfTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            b.setDataBlockPointer (1);
            // Three bytes written from pointer 1 cover indexes 1 to 3; index 3 lies past the old
            // end, so the buffer grows to 1 + 3 = 4 and the pointer ends at 4.
            b.overwriteDataBlock (new byte[]{ 0x04, 0x05, 0x06 });
            Assert.AreEqual (4, b.getSize ());
            Assert.AreEqual (4, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x04, 0x05, 0x06 }, b.readDataBlock (4));
        }
        [TestMethod]
        public void testDelete() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            b.setDataBlockPointer (2);
            // With the pointer at 2, delete removes the byte at the pointer, here the last one,
            // 0x03; the pointer stays at 2, now equal to the new size.
            b.delete ();
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            // readDataBlock with no argument reads everything from the pointer to the end.
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock ());
        }
        [TestMethod]
        public void testReadDataBlockAllInOne() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (0, b.getDataBlockPointer ());
            // From pointer 0 it returns all three bytes and, like the sized read, leaves the
            // pointer at the end.
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x03 }, b.readDataBlock ());
            Assert.AreEqual (3, b.getDataBlockPointer ());
        }
        [TestMethod]
        public void testAppendByteToTheBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // appendByte is the one-byte form of appendDataBlock and follows the same pointer
            // rule.
            b.appendByte (0x02);
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testFillBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // fill(0x02, 2) appends the value twice, giving a size of 1 + 2 = 3 with the pointer
            // at the end.
            b.fill (0x02, 2);
            Assert.AreEqual (3, b.getSize ());
            Assert.AreEqual (3, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x02 }, b.readDataBlock (3));
        }
        [TestMethod]
        public void testDeleteBeforeDataBlockPointer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            b.setDataBlockPointer (2);
            // deleteBefore drops every byte before the pointer, here indexes 0 and 1, and resets
            // the pointer to 0, so the remaining byte is read next.
            b.deleteBefore ();
            Assert.AreEqual (1, b.getSize ());
            Assert.AreEqual (0, b.getDataBlockPointer ());
            CollectionAssert.AreEqual (new byte[]{ 0x03 }, b.readDataBlock ());
        }
        [TestMethod]
        public void testDeleteAllBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            // With the pointer at the size, 3, deleteBefore empties the whole buffer.
            b.setDataBlockPointer (3);
            b.deleteBefore ();
            Assert.AreEqual (0, b.getSize ());
            Assert.AreEqual (0, b.getDataBlockPointer ());
            CollectionAssert.AreEqual (new byte[]{ }, b.readDataBlock ());
        }
        [TestMethod]
        public void testAppendDataBlockToTheBufferWithSize() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // The second argument limits how many bytes of the block are taken, so only the first
            // of 0x02, 0x03 is appended.
            b.appendDataBlock (new byte[]{ 0x02, 0x03 }, 1);
            Assert.AreEqual (2, b.getSize ());
            Assert.AreEqual (2, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02 }, b.readDataBlock (2));
        }
        [TestMethod]
        public void testClearBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            // clear empties the buffer and resets the pointer to 0.
            b.clear ();
            Assert.AreEqual (0, b.getSize ());
            Assert.AreEqual (0, b.getDataBlockPointer ());
            CollectionAssert.AreEqual (new byte[]{ }, b.readDataBlock ());
        }
        [TestMethod]
        public void testInsertDataBlockContainedInCurrentCapacity() {
            // The second constructor argument sets spare capacity; capacity() reports the room
            // left beyond the data, so it is 1 here with a size of 0.
            CLBuffer b = new CLBuffer (new byte[]{ }, 1);
            Assert.AreEqual (0, b.getSize ());
            Assert.AreEqual (1, b.capacity ());
            Assert.AreEqual (0, b.getDataBlockPointer ());
            b.insertDataBlock (new byte[]{ 0x01 });
            Assert.AreEqual (1, b.getSize ());
            // The one-byte insert fits in the spare room, dropping capacity from 1 to 0.
            Assert.AreEqual (0, b.capacity ());
            Assert.AreEqual (1, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01 }, b.readDataBlock (1));
            // Inserting before the end within the spare room shifts the bytes after the pointer.
            b = new CLBuffer (new byte[]{ 0x01, 0x03 }, 1);
            b.setDataBlockPointer (1);
            b.insertDataBlock (new byte[]{ 0x02 });
            Assert.AreEqual (0, b.capacity ());
            // getDataBuffer returns only the used bytes, without the spare room.
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x03 }, b.getDataBuffer ());
        }
        [TestMethod]
        public void testInsertDataBlockContainedWithReallocation() {
            CLBuffer b = new CLBuffer (new byte[]{ }, 2);
            Assert.AreEqual (0, b.getSize ());
            Assert.AreEqual (2, b.capacity ());
            Assert.AreEqual (0, b.getDataBlockPointer ());
            // Three bytes exceed the 2 spare slots, so the buffer grows; afterwards capacity reads
            // 2 again rather than 2 - 3.
            b.insertDataBlock (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            Assert.AreEqual (2, b.capacity ());
            Assert.AreEqual (3, b.getDataBlockPointer ());
            b.setDataBlockPointer (0);
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x03 }, b.readDataBlock (3));
        }
        [TestMethod]
        public void testGetDataBuffer() {
            CLBuffer b = new CLBuffer (new byte[]{ }, 2);
            b.insertDataBlock (new byte[]{ 0x01, 0x02, 0x03 });
            Assert.AreEqual (3, b.getSize ());
            // Even after growth, getDataBuffer returns exactly as many bytes as the size, three
            // here.
            CollectionAssert.AreEqual (new byte[]{ 0x01, 0x02, 0x03 }, b.getDataBuffer ());
        }
    }
}
