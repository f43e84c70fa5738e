/*
 * Decodes a card interaction block into CardInteractionCommandStruct, copies its fields one by one
 * into a CardInteractionRequest, and hands that request to the MobilePosAdapter singleton. run
 * rejects any block whose type is not CARD_INTERACTION or which is shorter than the marshalled
 * struct. The reply never carries the card outcome itself, only a fixed acknowledgement.
 */
using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Starts a card interaction on the terminal. Its outcome is fetched later with
    /// CARD_INTERACTION_RESULT or CARD_INTERACTION_RESULT_ASCII.
    /// </summary>
    public class CardInteractionCommand : Command
    {
        public override bool run(ref CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION)
            {
                return false;
            }

            // The check covers the whole struct, header included, because fromBytes reads
            // Marshal.SizeOf bytes from the start of the block; a shorter block would make it read
            // past the array.
            if (command == null || command.Length < Marshal.SizeOf(typeof(CardInteractionCommandStruct)))
            {
                return false;
            }

            CardInteractionCommandStruct cardInteractionInputBuffer = fromBytes<CardInteractionCommandStruct>(command);

            CardInteractionRequest cardInteractionRequest = new CardInteractionRequest();
            cardInteractionRequest.cardInteractionCommand = cardInteractionInputBuffer.cardInteractionCommand;
            cardInteractionRequest.apduCommands = cardInteractionInputBuffer.apduCommands;
            cardInteractionRequest.huntingTime = cardInteractionInputBuffer.huntingTime;
            cardInteractionRequest.magOptions = cardInteractionInputBuffer.magOptions;
            cardInteractionRequest.iccOption = cardInteractionInputBuffer.iccOption;
            cardInteractionRequest.ctlsOption = cardInteractionInputBuffer.ctlsOption;
            cardInteractionRequest.samSlot = cardInteractionInputBuffer.samSlot;
            cardInteractionRequest.powerOff = cardInteractionInputBuffer.powerOff;
            cardInteractionRequest.lastcmd = cardInteractionInputBuffer.lastcmd;

            // Nothing returned by this call reaches the reply; run returns true once the request
            // has been handed over.
            MPos.ConnectionLayer.MobilePosAdapter.getInstance().cardInteraction(cardInteractionRequest);

            return true;
        }

        public override byte[] getResponse()
        {
            CardInteractionResponse response = new CardInteractionResponse();
            response.response.type = 0;
            // Dispatch acknowledgement only.
            response.result = 1;
            return getBytes(response);
        }

        /// <summary>
        /// The wire layout is fixed by field order. The bool fields take 4 bytes each (0 or 1).
        /// </summary>
        [Serializable]
        public struct CardInteractionCommandStruct
        {
            /// <summary>
            /// commandBase comes first, so the header already decoded by Command.run overlays the
            /// start of this struct.
            /// </summary>
            public CommandStruct commandBase;

            /// <summary>
            /// Under ByValTStr, SizeConst counts the terminator, so this slot holds at most 4
            /// characters and apduCommands at most 2048.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 5)]
            public String cardInteractionCommand;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String apduCommands;

            public int huntingTime;
            public int magOptions;
            public int iccOption;
            public int ctlsOption;
            public int samSlot;

            public bool powerOff;
            public bool lastcmd;
        }

        [Serializable]
        public struct CardInteractionResponse
        {
            public ResponseStruct response;
            public int result;
        }
    }
}
