namespace MPos.ConnectionLayer
{
    /// <summary>
    /// Progress of a software update sent to the terminal: kit size, bytes sent, whether it runs.
    /// </summary>
    public class PosSwUpdateInfo
    {
        private int filesize;
        private bool running;
        private int sendsize;

        public void setFilesize(int filesize)
        {
            this.filesize = filesize;
        }

        public int getFilesize()
        {
            return filesize;
        }

        public void setRunning(bool running)
        {
            this.running = running;
        }

        public bool isRunning()
        {
            return running;
        }

        public void setSendsize(int sendsize)
        {
            this.sendsize = sendsize;
        }

        public int getSendsize()
        {
            return sendsize;
        }
    }
}
