/*
 * Keeps a growable byte array with a logical length (size) and a cursor (dataBlockPointer) from
 * which reads, inserts, overwrites and deletes all work. The array can be longer than size:
 * capacity() is the spare room, and growth adds initialCapacity extra bytes so later inserts can
 * shift in place. Each insert and read moves the cursor past the bytes it handled, so callers that
 * mix operations must reposition it with setDataBlockPointer. Append always moves the cursor to
 * the end first.
 */
using System;
using System.Linq;


namespace MPos.ConnectionLayer.Common
{
    public class CLBuffer
    {
        private byte[] dataBuffer;
        private int dataBlockPointer;
        private int size;

        private int initialCapacity;

        public CLBuffer()
        {
            initialize(new byte[0], 0);
        }

        public CLBuffer(int initialCapacity)
        {
            initialize(new byte[0], initialCapacity);
        }

        public CLBuffer(byte[] dataBuffer)
        {
            initialize(dataBuffer, 0);
        }

        public CLBuffer(byte[] dataBuffer, int initialCapacity)
        {
            initialize(dataBuffer, initialCapacity);
        }

        /// <summary>
        /// Inserting the initial data at position 0 advances the cursor, so the cursor is reset to
        /// 0 afterwards and reads start from the first byte.
        /// </summary>
        private void initialize(byte[] dataBuffer, int initialCapacity)
        {
            this.initialCapacity = initialCapacity;
            this.dataBuffer = new byte[this.initialCapacity];
            this.size = 0;

            dataBlockPointer = 0;

            insertDataBlock(dataBuffer);

            dataBlockPointer = 0;
        }

        /// <summary>
        /// Returns at most blockSize bytes from the cursor, clamped to what is left, and an empty
        /// array once the cursor reaches size. Example: size 10, cursor 7, blockSize 5 returns 3
        /// bytes and leaves the cursor at 10.
        /// </summary>
        public byte[] readDataBlock(int blockSize)
        {
            if (dataBlockPointer == getSize())
            {
                return new byte[0];
            }

            if (blockSize + dataBlockPointer > getSize())
            {
                blockSize = getSize() - dataBlockPointer;
            }

            byte[] dataBlock = Utility.ArrayCopyOfRange(dataBuffer, dataBlockPointer, dataBlockPointer + blockSize);

            dataBlockPointer += blockSize;

            return dataBlock;
        }

        public int getSize()
        {
            return size;
        }

        public byte[] readDataBlock()
        {
            return readDataBlock(getSize() - dataBlockPointer);
        }

        public int leftDataBytes()
        {
            return getSize() - dataBlockPointer;
        }

        public void appendDataBlock(byte[] dataBlock)
        {
            appendDataBlock(dataBlock, dataBlock.Length);
        }

        /// <summary>
        /// Leaves the cursor at the new end, so successive appends chain one after another.
        /// </summary>
        public void appendDataBlock(byte[] dataBlock, int dataBlockSize)
        {
            setDataBlockPointer(getSize());
            insertDataBlock(dataBlock, dataBlockSize);
        }

        public void appendByte(byte b)
        {
            appendDataBlock(new byte[] { b });
        }

        public void insertDataBlock(byte[] dataBlock)
        {
            insertDataBlock(dataBlock, dataBlock.Length);
        }

        /// <summary>
        /// Inserts at the cursor, shifts the existing bytes right, then advances the cursor past
        /// the inserted block. Example: initialCapacity 16, size 10 in a 16-byte array, inserting
        /// 20 bytes: capacity 6 is too small, so a 46-byte array (30 + 16) is made and size becomes
        /// 30.
        /// </summary>
        public void insertDataBlock(byte[] dataBlock, int dataBlockSize)
        {
            int newBufferSize = getSize() + dataBlockSize;

            // Enough spare room: the bytes from the cursor on move right to make space.
            if (capacity() >= dataBlockSize)
            {
                // Array.Copy handles overlapping source and destination within one array, so the
                // tail shifts without overwriting itself.
                Array.Copy(dataBuffer, dataBlockPointer, dataBuffer, dataBlockPointer + dataBlockSize, getSize() - dataBlockPointer);
                Array.Copy(dataBlock, 0, dataBuffer, dataBlockPointer, dataBlockSize);
            }
            else
            {
                byte[] newDataBuffer = new byte[newBufferSize + initialCapacity];

                Array.Copy(dataBuffer, 0, newDataBuffer, 0, dataBlockPointer);
                Array.Copy(dataBlock, 0, newDataBuffer, dataBlockPointer, dataBlockSize);
                Array.Copy(dataBuffer, dataBlockPointer, newDataBuffer, dataBlockPointer + dataBlockSize, getSize() - dataBlockPointer);

                dataBuffer = newDataBuffer;
            }

            this.size = newBufferSize;
            dataBlockPointer += dataBlockSize;
        }

        /// <summary>
        /// Writes over the bytes from the cursor onward and extends size only when the block runs
        /// past the end. The array is rebuilt to exactly the new size, so no spare capacity remains
        /// afterwards.
        /// </summary>
        public void overwriteDataBlock(byte[] dataBlock)
        {
            int newBufferSize = Math.Max(getSize(), dataBlockPointer + dataBlock.Length);
            byte[] newDataBuffer = new byte[newBufferSize];

            Array.Copy(dataBuffer, 0, newDataBuffer, 0, getSize());
            Array.Copy(dataBlock, 0, newDataBuffer, dataBlockPointer, dataBlock.Length);

            dataBuffer = newDataBuffer;
            size = newBufferSize;
            dataBlockPointer += dataBlock.Length;
        }

        /// <summary>
        /// Returns only the first size bytes in a new array, never the spare capacity.
        /// </summary>
        public byte[] getDataBuffer()
        {
            byte[] dataBuffer = new byte[getSize()];

            Array.Copy(this.dataBuffer, 0, dataBuffer, 0, getSize()); 

            return dataBuffer;
        }

        /// <summary>
        /// There is no range check here; later copies throw if the cursor lies outside 0..size.
        /// </summary>
        public void setDataBlockPointer(int dataBlockPointer)
        {
            this.dataBlockPointer = dataBlockPointer;
        }

        public int getDataBlockPointer()
        {
            return dataBlockPointer;
        }

        /// <summary>
        /// Truncates at the cursor, keeping only the bytes before it. The cursor stays put and now
        /// equals size.
        /// </summary>
        public void delete()
        {
            int deleteSize = dataBlockPointer;
            byte[] newDataBuffer = new byte[deleteSize];

            Array.Copy(dataBuffer, 0, newDataBuffer, 0, deleteSize);

            dataBuffer = newDataBuffer;
            size = deleteSize;
        }

        /// <summary>
        /// Drops the bytes before the cursor, moves the rest to the front and resets the cursor to
        /// 0.
        /// </summary>
        public void deleteBefore()
        {
            int newBufferSize = getSize() - dataBlockPointer;

            byte[] newDataBuffer = new byte[newBufferSize];

            Array.Copy(dataBuffer, dataBlockPointer, newDataBuffer, 0, newBufferSize);

            dataBuffer = newDataBuffer;
            size = newBufferSize;
            dataBlockPointer = 0;
        }


        public void fill(byte byteValue, int count)
        {
            byte[] dataBlock = new byte[count];

            Utility.ArrayFill(dataBlock, byteValue);

            appendDataBlock(dataBlock);
        }

        /// <summary>
        /// Moving the cursor to 0 first makes delete keep nothing, leaving a zero-length array.
        /// </summary>
        public void clear()
        {
            setDataBlockPointer(0);
            delete();
        }

        public int capacity()
        {
            return dataBuffer.Length - size;
        }
    }
}
