using System;
using System.IO;
using MPos.ConnectionLayer;
/// <summary>
/// Splits a file read fully into memory into chunks of packetSize bytes, each tagged with its
/// offset and whether it ends the file; call prepareNextPacket, then getNextPacket, until
/// isLastPacket is true.
/// </summary>
public class FileSendRequest
{
    /// <summary>
    /// Defaults to 1024 bytes; setPacketSize changes it for every later packet, including one
    /// mid-file.
    /// </summary>
    private int packetSize = PACKET_SIZE;

    // name of the file sent
    private String fileName;

    // path of the file sent
    private String filePath;

    // owner of the file sent
    private String fileOwner;

    // file type
    private FileType fileType;

    // current read position in the file
    private int fileOffset;

    // file size
    private int fileSize;

    // whether the file is sent in fast mode
    private bool fastMode;

    // last prepared packet
    private FileSendRequestPacket nextPacket;

    
    private byte[] totalFileArray;


    private Logger jalreraLogger = new Logger("FileSendRequest");

    public FileSendRequest(String filePath, FileType fileType, String fileOwner)
    {

        jalreraLogger.info("FileSendRequest()");
        this.fileName = Path.GetFileName(filePath);
        this.filePath = filePath;
        this.fileType = fileType;
        this.fileOwner = fileOwner;
        this.fileOffset = 0;
        this.fastMode = true;
        this.nextPacket = null;

        // The whole file is held in memory, so file size is bounded by available memory and int
        // offsets.
        var source = File.ReadAllBytes(this.filePath);
        this.totalFileArray = source;
        try
        {
            // Length of an array that already exists, so this assignment is not expected to throw.
            this.fileSize = source.Length;
        }
        catch (Exception e)
        {
            this.totalFileArray = null;
            jalreraLogger.error("FileInputStream.available() -> " + e.Message);
        }
    }


    public static byte[] SubArray(byte[] Data, int Offset, int Len)
    {
        var buffer = new byte[Len];

        Buffer.BlockCopy(Data, Offset, buffer, 0, Len);
        return buffer;
    }

    // prepare next data packet to send
    public void prepareNextPacket()
    {

        jalreraLogger.info("prepareNextPacket()");
        // Iterative file read
        var nextPacket = new FileSendRequestPacket();
        byte[] buffer = null;
        try
        {
            nextPacket.setOffset(this.fileOffset);

            // A zero or negative size yields a packet with null data, the offset left unchanged
            // and packetSize forced to 0, so every later call does the same.
            if (this.packetSize <= 0)
            {
                jalreraLogger.error("FileInputStream.read() -> no data");
                buffer = null;
                this.packetSize = 0;
            }
            // Last packet
            else if (this.fileOffset + this.packetSize > this.totalFileArray.Length)
            {
                // Example: 2500-byte file, size 1024, offset 2048 gives a final chunk of 452
                // bytes.
                var len = this.totalFileArray.Length - this.fileOffset;
                var lastBuffer = new byte[len];

                Buffer.BlockCopy(this.totalFileArray, this.fileOffset, lastBuffer, 0, len);
                buffer = lastBuffer;
                this.fileOffset += len;
            }
            // Middle part of the file - read next data chunk
            else
            {
                buffer = SubArray(this.totalFileArray,this.fileOffset, this.packetSize);
                this.fileOffset += this.packetSize;
            }

            jalreraLogger.info("FileInputStream.read() -> " + (buffer?.Length) + " bytes");

        }
        catch (Exception e)
        {
            jalreraLogger.error("FileInputStream.read() -> " + e.Message);
            // On failure the packet still goes out with null data and the offset not advanced.
            buffer = null;
        }

        nextPacket.setData(buffer);
        // The offset reaching the size marks the end; an empty file gives a last packet with zero
        // bytes on the first call.
        if (fileOffset == fileSize)
        {
            jalreraLogger.info("--- ULTIMO PACCHETTO INVIATO ---");
        }

        nextPacket.setLast(this.fileOffset == this.fileSize);

        // Only the latest packet is kept; calling again before getNextPacket drops the previous
        // one.
        this.nextPacket = nextPacket;
    }


    // return the name of the file
    public String getFileName()
    {
        jalreraLogger.info("getFileName() -> " + this.fileName);
        return this.fileName;
    }

    // return the owner of the file


    public String getFileOwner()
    {
        jalreraLogger.info("getFileOwner() -> " + this.fileOwner);
        return this.fileOwner;
    }

    // returns the type of file


    public FileType getFileType()
    {
        jalreraLogger.info("getFileType() -> " + this.fileType.ToString());
        return this.fileType;
    }

    // return the total file size


    public int getFileSize()
    {
        jalreraLogger.info("getFileSize() -> " + this.fileSize);
        return this.fileSize;
    }

    // return the last read packet


    public FileSendRequestPacket getNextPacket()
    {
        jalreraLogger.info("getNextPacket() -> " + this.nextPacket);
        return this.nextPacket;
    }

    // returns true if the whole file has been read


    public bool isLastPacket()
    {
        jalreraLogger.info("isLastPacket()");
        bool isLast = false;
        // Uses >= while setLast uses ==, though both agree because the offset never passes the
        // size.
        if (this.fileOffset >= this.fileSize)
        {
            jalreraLogger.info("last packet");
            isLast = true;
        }

        return isLast;
    }


    public void setFastMode(bool fastMode)
    {
        jalreraLogger.info("setFastMode(" + fastMode + ")");
        this.fastMode = fastMode;
    }


    public void setPacketSize(int packetSize)
    {
        jalreraLogger.info("setPacketSize(" + packetSize + ")");
        this.packetSize = packetSize;
    }

    // returns if the file is to be sent in fast mode
    public bool isFastMode()
    {
        jalreraLogger.info("isFastMode() -> " + this.fastMode);
        return fastMode;
    }

    private static int PACKET_SIZE = 1024;
}
