/*
 * Asks the payment library to reverse a payment while passing the two additional data fields typed
 * in the reverse payment tab, and shows the outcome there and in the header bar. ExecuteAsync sets
 * a reversal-running status, awaits the call, and on a non-null result sets the completed status
 * and copies result fields and receipt text into the same view model it read the fields from. It
 * does nothing unless the library reports it is started up.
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
    /// This command works on the same view model type as ReversePaymentCommand but also reads
    /// AddDataField47 and AddDataField48 from it.
    /// </summary>
    public class ReversePaymentExtCommand : TabControlCommonAsyncCommand
    {
        private readonly ReversePaymentViewModel _reversePaymentViewModel;

        public ReversePaymentExtCommand(ReversePaymentViewModel reversePaymentViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _reversePaymentViewModel = reversePaymentViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // The command runs only when IsStartedUp returns exactly 1.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_RUNNING.ToString();

                // Both fields go to the library as they stand in the view, with no check here.
                Lib.src.Model.ReversalResult reversalResult = await JalreraLib.ReversePaymentExt(_reversePaymentViewModel.AddDataField47, _reversePaymentViewModel.AddDataField48);

                // On a null result the header stays on the reversal-running status and the view
                // keeps its old values.
                if (reversalResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    // Only result, action code, card entry mode, verification method and receipt
                    // flag are copied; no message field is set.
                    _reversePaymentViewModel.Result = reversalResult.responseBase.transactionResult;
                    _reversePaymentViewModel.ErrorCode = reversalResult.actionCode;
                    _reversePaymentViewModel.CardEntryMode = reversalResult.technologyType;
                    _reversePaymentViewModel.CardHolderVerificationMethod = reversalResult.receiptExtendedData.cvmr;
                    _reversePaymentViewModel.ReceiptIsPresent = reversalResult.responseBase.isReceiptPresent;
                    // A null receipt or null rows clears Receipt to an empty string.
                    if (reversalResult.responseBase.receipt != null && reversalResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Take keeps at most numReceiptRows lines: 2 rows with a count of 5 gives
                        // 2 lines, each ending in CRLF.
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
