/*
 * Builds a card interaction request from the card interaction view, sends it to the started
 * library, and writes the returned track data, card types and response back to the view. The
 * header bar shows running and completed states around the awaited call. When the library is not
 * started, nothing is sent and neither view changes.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.CardInteraction;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.CardInteraction
{
    public class CardInteractionCommand : TabControlCommonAsyncCommand
    {
        /// <summary>
        /// View that supplies the request fields and receives the result fields.
        /// </summary>
        private readonly CardInteractionViewModel _cardInteractionViewModel;

        public CardInteractionCommand(CardInteractionViewModel cardInteractionViewModel, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
        {
            _cardInteractionViewModel = cardInteractionViewModel;
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                // The view holds PowerOff and LastCommand as numbers, so any non-zero value, e.g.
                // 2, becomes true in the request.
                CardInteractionRequest request = new CardInteractionRequest
                {
                    cardInteractionCommand = _cardInteractionViewModel.CardInteractionCommand,
                    apduCommand = _cardInteractionViewModel.ApduCommand,
                    huntingTime = _cardInteractionViewModel.HuntingTime,
                    magOptions = _cardInteractionViewModel.MagOption,
                    iccOption = _cardInteractionViewModel.IccOption,
                    ctlsOption = _cardInteractionViewModel.CtlsOption,
                    samSlot = _cardInteractionViewModel.SamSlot,
                    powerOff = _cardInteractionViewModel.PowerOff != 0,
                    lastcmd = _cardInteractionViewModel.LastCommand != 0
                };

                HeaderBar.PosStatus = "POS_CARD_INTERACTION_RUNNING";
                CardInteractionResult cardInteractionResult = await JalreraLib.CardInteractionRequest(request);

                // A null result leaves the status at POS_CARD_INTERACTION_RUNNING and the card
                // fields at their earlier values.
                if(cardInteractionResult != null)
                {
                    HeaderBar.PosStatus = "POS_CARD_INTERACTION_COMPLETED";
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    _cardInteractionViewModel.ResultCode = cardInteractionResult.resultCode;
                    _cardInteractionViewModel.Track1Data = cardInteractionResult.track1Data;
                    _cardInteractionViewModel.Track2Data = cardInteractionResult.track2Data;
                    _cardInteractionViewModel.Track3Data = cardInteractionResult.track3Data;
                    _cardInteractionViewModel.IccCardType = cardInteractionResult.iccCardType;
                    _cardInteractionViewModel.ClessCardType = cardInteractionResult.clessCardType;
                    _cardInteractionViewModel.Response = cardInteractionResult.response;
                    // The same response text feeds both the raw field and the hex field.
                    _cardInteractionViewModel.ResponseHex = cardInteractionResult.response;
                    // The response must be hex text of even length, because Convert.FromHexString
                    // throws otherwise. For example, "414243" becomes the bytes 0x41 0x42 0x43 and
                    // shows as ABC.
                    _cardInteractionViewModel.ResponseAscii = System.Text.Encoding.ASCII.GetString(Convert.FromHexString(cardInteractionResult.response));
                }
            }
        }
    }
}
