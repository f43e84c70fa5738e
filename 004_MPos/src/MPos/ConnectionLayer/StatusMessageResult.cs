namespace MPos.ConnectionLayer
{
    /// <summary>
    /// A status message the terminal sent on its own: code and text.
    /// </summary>
    public class StatusMessageResult
    {
        private int code;
        private string description;

        public void setCode(int code)
        {
            this.code = code;
        }

        public int getCode()
        {
            return code;
        }

        public void setDescription(string description)
        {
            this.description = description;
        }

        public string getDescription()
        {
            return description;
        }
    }
}
