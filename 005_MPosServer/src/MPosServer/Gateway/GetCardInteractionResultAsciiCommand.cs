using System;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    /// <summary>
    /// Fetches the latest card interaction result and returns only its response in ASCII. Like
    /// CARD_INTERACTION_RESULT the reply has no ResponseStruct header; with no result yet it is
    /// empty.
    /// </summary>
    public class GetCardInteractionResultAsciiCommand : Command
    {
        CardInteractionResultExt cardInteractionResultExt;

        [Serializable]
        public struct GetCardInteractionResultAsciiCommandResponse
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 2049)]
            public String responseAscii;
        }

        public override bool run(ref Command.CommandStruct commandBase, byte[] command)
        {
            if (commandBase.type != MPosServer.Gateway.CommandType.MOBILEPOSADAPERCOMMANDTYPE_CARD_INTERACTION_RESULT_ASCII)
            {
                return false;
            }

            cardInteractionResultExt = MPos.ConnectionLayer.MobilePosAdapter.getInstance().getCardInteractionResult();
            return true;
        }

        public override byte[] getResponse()
        {
            GetCardInteractionResultAsciiCommandResponse response = new GetCardInteractionResultAsciiCommandResponse();
            if (cardInteractionResultExt != null)
            {
                response.responseAscii = cardInteractionResultExt.GetResponseAscii();
            }
            return getBytes(response);
        }
    }
}
