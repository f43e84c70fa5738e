/*
 * Wraps a single PosSoftwareUpdateResultCode, stored and returned unchanged; before setResult is
 * called it holds the enum's default value.
 */
namespace MPos.ConnectionLayer
{
    public class PosSoftwareUpdateResult
    {
        private PosSoftwareUpdateResultCode result;

        public void setResult(PosSoftwareUpdateResultCode result)
        {
            this.result = result;
        }

        public PosSoftwareUpdateResultCode getResult()
        {
            return result;
        }
    }
}
