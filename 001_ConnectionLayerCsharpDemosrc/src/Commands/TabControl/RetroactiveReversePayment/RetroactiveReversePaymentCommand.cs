using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.RetroactiveReversePayment;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Runtime.CompilerServices;
using static System.Net.Mime.MediaTypeNames;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.RetroactiveReversePayment
{
    /// <summary>
    /// Builds retroactive reversal data from the view, then sends it to the library and shows the
    /// result and receipt.
    /// </summary>
    public class RetroactiveReversePaymentCommand : TabControlCommonAsyncCommand
    {
        private readonly RetroactiveReversePaymentViewModel _retroactiveReversePaymentViewModel;

        public RetroactiveReversePaymentCommand(RetroactiveReversePaymentViewModel reversePaymentViewModel, HeaderBarViewModel hedaerBarViewModel, JalreraLibApi jalreraLib)
            : base(hedaerBarViewModel, jalreraLib)
        {
            _retroactiveReversePaymentViewModel = reversePaymentViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Nothing is built or sent unless IsStartedUp returns exactly 1.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_RUNNING.ToString();

                var retroactiveReversalData = new RetroactiveReversalData();

                // The original date is copied from the view as it is, with no check here.
                retroactiveReversalData.orgDate = _retroactiveReversePaymentViewModel.OriginDate;

                // The flags are tested in a fixed order and the first one set wins; if several are
                // set, manual entry takes priority over stripe, then chip contact, contactless and
                // chip-stripe-contactless.
                if (_retroactiveReversePaymentViewModel.IsManual)
                {
                    retroactiveReversalData.cardholderDetector = ECardholderDetector.BY_MANUAL_TRANSIT;
                    // The card number and expiry date are filled in only for manual entry; the
                    // other detectors leave them unset.
                    retroactiveReversalData.maCardNbr = _retroactiveReversePaymentViewModel.ManualCardNumber;
                    retroactiveReversalData.maCardExpiryDate = _retroactiveReversePaymentViewModel.ManualCardExpiryDate;
                }
                else if (_retroactiveReversePaymentViewModel.IsStripe)
                {
                    retroactiveReversalData.cardholderDetector = ECardholderDetector.BY_STRIPE;
                }
                else if (_retroactiveReversePaymentViewModel.IsChipContact)
                {
                    retroactiveReversalData.cardholderDetector = ECardholderDetector.BY_CHIP_CONTACT;
                }
                else if (_retroactiveReversePaymentViewModel.IsChipContactless)
                {
                    retroactiveReversalData.cardholderDetector = ECardholderDetector.BY_CHIP_CONTACTLESS;
                }
                else if (_retroactiveReversePaymentViewModel.IsChipStripeContactless)
                {
                    retroactiveReversalData.cardholderDetector = ECardholderDetector.BY_CHIP_STRIPE_CONTACTLESS;
                }
                else
                    retroactiveReversalData.cardholderDetector = ECardholderDetector.NONE;

                // Reuses the payment reversal statuses in the header, not statuses of its own.
                Lib.src.Model.ReversalResult reversalResult = await JalreraLib.RetroactiveReversalPayment(retroactiveReversalData);

                // A null result leaves the header on "running" and does not touch the view.
                if (reversalResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    _retroactiveReversePaymentViewModel.Result = reversalResult.Result;
                    _retroactiveReversePaymentViewModel.ErrorCode = reversalResult.ErrorCode;
                    _retroactiveReversePaymentViewModel.Message1 = reversalResult.Message1;
                    _retroactiveReversePaymentViewModel.Message2 = reversalResult.Message2;
                    _retroactiveReversePaymentViewModel.Message3 = reversalResult.Message3;
                    _retroactiveReversePaymentViewModel.CardEntryMode = reversalResult.CardEntryMode;
                    _retroactiveReversePaymentViewModel.CardHolderVerificationMethod = reversalResult.CardHolderVerificationMethod;
                    _retroactiveReversePaymentViewModel.ReceiptIsPresent = reversalResult.ReceiptIsPresent;
                    // Only receipt and rows are checked; responseBase itself is assumed non-null.
                    if (reversalResult.responseBase.receipt != null && reversalResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Each row becomes one line ending in CRLF.
                        foreach (var receiptLine in reversalResult.responseBase.receipt.rows)
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _retroactiveReversePaymentViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _retroactiveReversePaymentViewModel.Receipt = "";
                }
            }

        }
    }
}
