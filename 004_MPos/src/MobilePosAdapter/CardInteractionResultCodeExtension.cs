/*
 * Maps an integer result code to a CardInteractionResultCode through a switch. Values 0 to 6 each
 * have their own member. 7, negatives and anything larger all fall to RESULT_CARD_ERROR, so no
 * input throws. For example, GetValue(5) gives RESULT_CARD_NOT_PRESENT and GetValue(9) gives
 * RESULT_CARD_ERROR.
 */
namespace MobilePosAdapter
{
    public class CardInteractionResultCodeExtension
    {

        public static CardInteractionResultCode GetValue(int value)
        {
            switch (value)
            {
                case 0:
                    return CardInteractionResultCode.RESULT_CARD_EXCECUTION_SUCCESS;
                case 1:
                    return CardInteractionResultCode.RESULT_CARD_ERROR_FORMAT;
                case 2:
                    return CardInteractionResultCode.RESULT_CARD_PAYMENT_CARD_DETECTED;
                case 3:
                    return CardInteractionResultCode.RESULT_POS_COMMUNICATION_ERROR;
                case 4:
                    return CardInteractionResultCode.RESULT_POS_BUSY;
                case 5:
                    return CardInteractionResultCode.RESULT_CARD_NOT_PRESENT;
                case 6:
                    return CardInteractionResultCode.RESULT_CARD_SAM_NOT_ACTIVE;
                case 7:
                default:
                    return CardInteractionResultCode.RESULT_CARD_ERROR;
            }
        }
    }
}
