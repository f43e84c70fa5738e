/*
 * String command codes, grouped into detection, deactivation, card exchange and cancel sets as the
 * inline comments label them. Each is a public static field rather than a constant, so it is not
 * readonly. Any assignment anywhere changes the value every user sees.
 */
using System;

namespace MobilePosAdapter
{
    public class CardInteractionCommand
    {
        //Detection-Activation-Presence
        public static string CARD_DETECT = "ATBO";
        public static String SLAVE_ACTIVATION = "ATCA";
        public static String CARD_STATE = "ATBS";

        //Deactivation-Extraction
        public static String CARD_EXTRACTION = "ATBB";

        //Exchange with the card
        public static String SEND_APDU = "ATBP";
        public static String SEND_CTS = "ATCT";
        public static String SAM_OPEN = "ATSO";
        public static String SAM_SEND_APDU = "ATSC";

        //Exchange MIFARE ULTRALIGHT Commands
        public static String SEND_MIFARE = "ATMF";


        //Exchange STM SR Commands
        public static String SEND_STM_SRI_SRT = "ATSR";


        public static String SLAVE_DEACTIVATION = "ATDA";
        public static String SLAVE_DEACTIVATION_HOLD_CARD = "ATDH";

        //Cancel
        public static String CANCEL_COMMAND = "ATZC";
    }
}
