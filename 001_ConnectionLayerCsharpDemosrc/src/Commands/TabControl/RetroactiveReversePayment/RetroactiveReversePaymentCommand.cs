/*
 * Sends a reversal of an earlier transaction described by fields the user types into the
 * retroactive reversal tab, and shows the outcome there and in the header bar. ExecuteAsync packs
 * the eight view fields into a RetroactiveReversalData, sets a reversal-running status, awaits the
 * library, and on a non-null result sets the reversal-completed status and copies the result
 * fields and receipt text back into the view model. Nothing happens unless the library reports it
 * is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.RetroactiveReversePayment;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Runtime.CompilerServices;
using static System.Net.Mime.MediaTypeNames;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.RetroactiveReversePayment
{
    /// <summary>
    /// The same view model supplies the transaction fields and receives the result.
    /// </summary>
    public class RetroactiveReversePaymentCommand : TabControlCommonAsyncCommand
    {
        private readonly RetroactiveReversePaymentViewModel _retroactiveReversePaymentViewModel;

        public RetroactiveReversePaymentCommand(RetroactiveReversePaymentViewModel retroactiveReversePaymentViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _retroactiveReversePaymentViewModel = retroactiveReversePaymentViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Only a return of exactly 1 lets the reversal run.
            if (JalreraLib.IsStartedUp() == 1)
            {
                // Reversal commands use the reversal statuses rather than the payment ones used by
                // the payment commands.
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_RUNNING.ToString();

                // The original transaction's fields are copied from the view as typed, with no
                // check here.
                var retroactiveReversalData = new RetroactiveReversalData
                {
                    cardPAN = _retroactiveReversePaymentViewModel.CardPan,
                    AIIC = _retroactiveReversePaymentViewModel.Aiic,
                    amount = _retroactiveReversePaymentViewModel.Amount,
                    autCode = _retroactiveReversePaymentViewModel.AutCode,
                    STAN = _retroactiveReversePaymentViewModel.Stan,
                    date = _retroactiveReversePaymentViewModel.Date,
                    time = _retroactiveReversePaymentViewModel.Time,
                    preAuthCode = _retroactiveReversePaymentViewModel.PreAuthCode
                };

                // The packed data plus two empty strings are the whole input; nothing else from
                // the view is sent.
                Lib.src.Model.ReversalResult reversalResult = await JalreraLib.RetroactiveReversePayment(retroactiveReversalData, "", "");

                // On a null result the header keeps the reversal-running status and the view keeps
                // its old values.
                if (reversalResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    // No message field is set for reversals, unlike the payment commands: only
                    // result, action code, card entry mode, verification method and receipt flag
                    // are copied. CardHolderVerificationMethod needs receiptExtendedData to be
                    // non-null.
                    _retroactiveReversePaymentViewModel.Result = reversalResult.responseBase.transactionResult;
                    _retroactiveReversePaymentViewModel.ErrorCode = reversalResult.actionCode;
                    _retroactiveReversePaymentViewModel.CardEntryMode = reversalResult.technologyType;
                    _retroactiveReversePaymentViewModel.CardHolderVerificationMethod = reversalResult.receiptExtendedData.cvmr;
                    _retroactiveReversePaymentViewModel.ReceiptIsPresent = reversalResult.responseBase.isReceiptPresent;
                    // A null receipt or null rows sets Receipt to an empty string, so an older
                    // receipt is not left showing.
                    if (reversalResult.responseBase.receipt != null && reversalResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Lines beyond numReceiptRows are dropped. For example, 6 rows with a
                        // count of 4 gives 4 lines, each followed by CRLF.
                        foreach (var receiptLine in reversalResult.responseBase.receipt.rows.Take(reversalResult.responseBase.receipt.numReceiptRows))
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
