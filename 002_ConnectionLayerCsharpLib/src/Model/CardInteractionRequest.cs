using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    /// <summary>
    /// A card interaction: a four-character command (for example "ATBO", or "ATZC" to cancel)
    /// with its APDU commands and options.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class CardInteractionRequest
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
        public string cardInteractionCommand;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string apduCommand;
        public int huntingTime;
        public int magOptions;
        public int iccOption;
        public int ctlsOption;
        public int samSlot;
        public bool powerOff;
        public bool lastcmd;
    }
}
