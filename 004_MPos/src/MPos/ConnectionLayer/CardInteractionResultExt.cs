/*
 * Holds a terminal's reply to a card interaction as private fields behind Set/Get pairs, one pair
 * per value. The object stores and returns each value unchanged, with no checks and no derived
 * fields. It carries the same values as the interop CardInteractionResult plus responseAscii,
 * which has no counterpart there.
 */
namespace MPos.ConnectionLayer
{
    /// <summary>
    /// What the terminal answered to a card interaction command: card state, tracks, ATR and the APDU response (hex and ASCII).
    /// </summary>
    public class CardInteractionResultExt
    {
        /// <summary>
        /// Unset strings stay null and unset numbers stay 0, or false, until the matching setter
        /// runs.
        /// </summary>
        private string cardInteractionCommand;
        private int resultCode;
        private bool cardPresent;
        /// <summary>
        /// Each track keeps its length apart from its data. Nothing ties track1Lenght to
        /// track1Data.Length, so a caller that changes one must set the other.
        /// </summary>
        private int track1Lenght;
        private string track1Data;
        private int track2Lenght;
        private string track2Data;
        private int track3Lenght;
        private string track3Data;
        private string iccCardType;
        private string clessCardType;
        /// <summary>
        /// The same holds for atrLength and atr.
        /// </summary>
        private int atrLength;
        private string atr;
        private string cancelledCommand;
        /// <summary>
        /// response and responseAscii are independent, and nothing derives one from the other, so
        /// each must be set on its own.
        /// </summary>
        private string response;
        private string responseAscii;

        public void SetCardInteractionCommand(string cardInteractionCommand)
        {
            this.cardInteractionCommand = cardInteractionCommand;
        }

        public string GetCardInteractionCommand()
        {
            return cardInteractionCommand;
        }

        /// <summary>
        /// Stores any int, and no result code is interpreted here.
        /// </summary>
        public void SetResultCode(int resultCode)
        {
            this.resultCode = resultCode;
        }

        public int GetResultCode()
        {
            return resultCode;
        }

        public void SetCardPresent(bool cardPresent)
        {
            this.cardPresent = cardPresent;
        }

        /// <summary>
        /// Returns false until SetCardPresent(true) is called.
        /// </summary>
        public bool IsCardPresent()
        {
            return cardPresent;
        }

        /// <summary>
        /// The method names keep the Lenght spelling of their fields, so renaming either side means
        /// updating every caller.
        /// </summary>
        public void SetTrack1Lenght(int track1Lenght)
        {
            this.track1Lenght = track1Lenght;
        }

        public int GetTrack1Lenght()
        {
            return track1Lenght;
        }

        public void SetTrack1Data(string track1Data)
        {
            this.track1Data = track1Data;
        }

        public string GetTrack1Data()
        {
            return track1Data;
        }

        public void SetTrack2Lenght(int track2Lenght)
        {
            this.track2Lenght = track2Lenght;
        }

        public int GetTrack2Lenght()
        {
            return track2Lenght;
        }

        public void SetTrack2Data(string track2Data)
        {
            this.track2Data = track2Data;
        }

        public string GetTrack2Data()
        {
            return track2Data;
        }

        public void SetTrack3Lenght(int track3Lenght)
        {
            this.track3Lenght = track3Lenght;
        }

        public int GetTrack3Lenght()
        {
            return track3Lenght;
        }

        public void SetTrack3Data(string track3Data)
        {
            this.track3Data = track3Data;
        }

        public string GetTrack3Data()
        {
            return track3Data;
        }

        public void SetIccCardType(string iccCardType)
        {
            this.iccCardType = iccCardType;
        }

        public string GetIccCardType()
        {
            return iccCardType;
        }

        public void SetClessCardType(string clessCardType)
        {
            this.clessCardType = clessCardType;
        }

        public string GetClessCardType()
        {
            return clessCardType;
        }

        public void SetAtrLength(int atrLength)
        {
            this.atrLength = atrLength;
        }

        public int GetAtrLength()
        {
            return atrLength;
        }

        /// <summary>
        /// Stores the ATR string as given, and its length is not recomputed.
        /// </summary>
        public void SetAtr(string atr)
        {
            this.atr = atr;
        }

        public string GetAtr()
        {
            return atr;
        }

        /// <summary>
        /// cancelledCommand is separate from cardInteractionCommand. Both are plain strings with no
        /// format check.
        /// </summary>
        public void SetCancelledCommand(string cancelledCommand)
        {
            this.cancelledCommand = cancelledCommand;
        }

        public string GetCancelledCommand()
        {
            return cancelledCommand;
        }

        public void SetResponse(string response)
        {
            this.response = response;
        }

        public string GetResponse()
        {
            return response;
        }

        /// <summary>
        /// Stores the string as given, and no conversion from response happens here.
        /// </summary>
        public void SetResponseAscii(string responseAscii)
        {
            this.responseAscii = responseAscii;
        }

        public string GetResponseAscii()
        {
            return responseAscii;
        }
    }
}
