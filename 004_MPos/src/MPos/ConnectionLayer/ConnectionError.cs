/*
 * Wraps one ConnectionErrorCode in a settable holder; before setConnectionErrorCode runs, the
 * getter returns the enum's default zero value.
 */
namespace MPos.ConnectionLayer
{
    public class ConnectionError
    {
        private ConnectionErrorCode connectionErrorCode;	// Detail of the Connection Error message

        public void setConnectionErrorCode(ConnectionErrorCode connectionErrorCode)
        {
            this.connectionErrorCode = connectionErrorCode;
        }

        public ConnectionErrorCode getConnectionErrorCode()
        {
            return connectionErrorCode;
        }
    }

}
