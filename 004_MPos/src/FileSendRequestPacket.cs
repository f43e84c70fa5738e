/*
 * Carries one chunk of a file transfer, which FileSendRequest.prepareNextPacket fills with its
 * start offset, its bytes and a last-chunk flag.
 */
using MPos.ConnectionLayer;

public class FileSendRequestPacket
{
    private int offset;
    private bool isLast;
    /// <summary>
    /// Null when the read in prepareNextPacket throws or its packet size is zero or less.
    /// </summary>
    private byte[] data;

    public byte[] getData()
    {
        return this.data;
    }

    public void setData(byte[] data)
    {
        this.data = data;
    }

    public int getOffset()
    {
        return this.offset;
    }

    public void setOffset(int offset)
    {
        this.offset = offset;
    }

    public bool IsLast()
    {
        return this.isLast;
    }

    public void setLast(bool last)
    {
        this.isLast = last;
    }
}
