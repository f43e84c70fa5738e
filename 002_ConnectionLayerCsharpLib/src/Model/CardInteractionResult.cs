/*
 * Receives a card interaction reply from native code in a fixed sequential layout. Each track and
 * the ATR come with a separate length field, and each text buffer is an inline array sized by its
 * SizeConst.
 */
using System.Runtime.InteropServices;

namespace Connection.Layer.Csharp.Lib.src.Model
{
    [StructLayout(LayoutKind.Sequential)]
    public class CardInteractionResult
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
        public string cardInteractionCommand;
        public int resultCode;
        public bool cardPresent;
        /// <summary>
        /// The length travels beside track1Data, and nothing here checks that the two agree.
        /// </summary>
        public int track1Length;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string track1Data;
        public int track2Length;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string track2Data;
        public int track3Length;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string track3Data;
        /// <summary>
        /// Three slots leave room for two characters and the null.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3)]
        public string iccCardType;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3)]
        public string clessCardType;
        public int atrLength;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string atr;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
        public string response;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3)]
        public string cancelledCommand;
    }
}
