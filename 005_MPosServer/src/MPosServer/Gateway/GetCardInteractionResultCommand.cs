/*
 * Fetches the latest card interaction result from the shared adapter and flattens it into a
 * fixed-layout reply. run stores the adapter's result object in a field. getResponse, called
 * afterwards, copies every getter into GetCardInterctionResultCommandResponse and serialises it.
 * The field persists between calls, so a later getResponse without a new run repeats the previous
 * result, and a null result from the adapter gives the zeroed reply.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    public class GetCardInteractionResultCommand : DataAcquisitionCommand
    {
        /// <summary>
        /// Set only by run. It stays null until the first accepted run, or whenever the adapter
        /// returns null.
        /// </summary>
        CardInteractionResultExt cardInteractionResultExt;

        /// <summary>
        /// Unlike most replies, this one has no ResponseStruct header and starts directly with the
        /// command text. Each track, the ATR and the response text sit in 2049-character buffers,
        /// so the reply is large.
        /// </summary>
        [Serializable]
        public struct GetCardInterctionResultCommandResponse
        {
             [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
            public String cardInteractionCommand;
            public int resultCode;
            public bool cardPresent;
            /// <summary>
            /// Lengths come from the result's own getters rather than from the strings, so they
            /// report what the adapter says.
            /// </summary>
            public int track1Lenght;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String track1Data;
            public int track2Lenght;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String track2Data;
            public int track3Lenght;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String track3Data;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3)]
            public String iccCardType;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3)]
            public String clessCardType;
            public int atrLength;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String atr;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String response;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 3)]
            public String cancelledCommand;
        }
        /// <summary>
        /// Before any card interaction the reply is all zeros.
        /// </summary>
        public override byte[] getResponse()
        {
            GetCardInterctionResultCommandResponse cardInteractionResultCommand = new GetCardInterctionResultCommandResponse();
            if (cardInteractionResultExt == null)
            {
                return getBytes(cardInteractionResultCommand);
            }
            cardInteractionResultCommand.cardInteractionCommand = cardInteractionResultExt.GetCardInteractionCommand();
            cardInteractionResultCommand.resultCode = cardInteractionResultExt.GetResultCode();
            cardInteractionResultCommand.cardPresent = cardInteractionResultExt.IsCardPresent();
            cardInteractionResultCommand.track1Lenght = cardInteractionResultExt.GetTrack1Lenght();
            cardInteractionResultCommand.track1Data = cardInteractionResultExt.GetTrack1Data();
            cardInteractionResultCommand.track2Lenght = cardInteractionResultExt.GetTrack2Lenght();
            cardInteractionResultCommand.track2Data = cardInteractionResultExt.GetTrack2Data();
            cardInteractionResultCommand.track3Lenght = cardInteractionResultExt.GetTrack3Lenght();
            cardInteractionResultCommand.track3Data = cardInteractionResultExt.GetTrack3Data();
            // The two card-type fields are assigned in reverse of their declaration order; the
            // layout follows the declaration, not this order.
            cardInteractionResultCommand.clessCardType = cardInteractionResultExt.GetClessCardType();
            cardInteractionResultCommand.iccCardType = cardInteractionResultExt.GetIccCardType();
            cardInteractionResultCommand.atrLength = cardInteractionResultExt.GetAtrLength();
            cardInteractionResultCommand.atr = cardInteractionResultExt.GetAtr();
            cardInteractionResultCommand.response = cardInteractionResultExt.GetResponse();
            cardInteractionResultCommand.cancelledCommand = cardInteractionResultExt.GetCancelledCommand();
            return getBytes(cardInteractionResultCommand);
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            // The payload is ignored; only the header type selects this handler.
            if(commandBase.type != CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT)
            {
                return false;
            }

            // Each accepted run replaces the stored result, even with null.
            cardInteractionResultExt = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getCardInteractionResult();
            return true;
        }
    }
}
