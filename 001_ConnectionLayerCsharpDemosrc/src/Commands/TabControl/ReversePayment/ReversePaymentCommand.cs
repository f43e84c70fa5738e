/*
 * Asks the payment library to reverse a payment and shows the outcome in the reverse payment tab
 * and header bar. ExecuteAsync sets a reversal-running status, awaits the call, and on a non-null
 * result sets the reversal-completed status and copies result fields and a receipt text into the
 * view model. The command is skipped unless the library reports it is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.ReversePayment;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Runtime.CompilerServices;
using static System.Net.Mime.MediaTypeNames;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.ReversePayment
{
    /// <summary>
    /// The view model here only receives results; nothing is read from it before the call.
    /// </summary>
    public class ReversePaymentCommand : TabControlCommonAsyncCommand
    {
        private readonly ReversePaymentViewModel _reversePaymentViewModel;

        public ReversePaymentCommand(ReversePaymentViewModel reversePaymentViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _reversePaymentViewModel = reversePaymentViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Any value other than 1 skips the command and leaves the header unchanged.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_RUNNING.ToString();

                // The call takes no arguments, so no value typed in the view goes into it.
                Lib.src.Model.ReversalResult reversalResult = await JalreraLib.ReversePayment();

                // A null result leaves the header on the reversal-running status and the view
                // unchanged.
                if (reversalResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    // No message field is copied for reversals; CardHolderVerificationMethod needs
                    // receiptExtendedData to be non-null.
                    _reversePaymentViewModel.Result = reversalResult.responseBase.transactionResult;
                    _reversePaymentViewModel.ErrorCode = reversalResult.actionCode;
                    _reversePaymentViewModel.CardEntryMode = reversalResult.technologyType;
                    _reversePaymentViewModel.CardHolderVerificationMethod = reversalResult.receiptExtendedData.cvmr;
                    _reversePaymentViewModel.ReceiptIsPresent = reversalResult.responseBase.isReceiptPresent;
                    // With no receipt or no rows, Receipt is cleared to an empty string.
                    if (reversalResult.responseBase.receipt != null && reversalResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Up to numReceiptRows lines are joined with a CRLF after each; a count of
                        // 0 gives an empty receipt.
                        foreach (var receiptLine in reversalResult.responseBase.receipt.rows.Take(reversalResult.responseBase.receipt.numReceiptRows))
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _reversePaymentViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _reversePaymentViewModel.Receipt = "";
                }
            }

        }
    }
}
