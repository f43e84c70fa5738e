namespace MPos.ConnectionLayer
{
    /// <summary>
    /// Asks the terminal to acquire data from the customer: the action, how long to wait, whether
    /// the customer may cancel and whether the data is shown on the display.
    /// </summary>
    public class DataAcquisitionRequest
    {
        public int actionValue;
        public int timeout;
        public bool customerCancel;
        public bool showOnDisplay;
    }
}
