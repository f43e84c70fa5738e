namespace MPos.ConnectionLayer
{
    /// <summary>
    /// One card interaction command for the terminal (see CardInteractionCommand for the codes)
    /// with its reader options and the APDU commands to send to the card.
    /// </summary>
    public class CardInteractionRequest
    {
        public string cardInteractionCommand;
        public string apduCommands;
        public int huntingTime;
        public int magOptions;
        public int iccOption;
        public int ctlsOption;
        public int samSlot;
        public bool powerOff;
        public bool lastcmd;
    }
}
