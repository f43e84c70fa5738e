using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.ReversePayment;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Runtime.CompilerServices;
using static System.Net.Mime.MediaTypeNames;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.ReversePayment
{
    /// <summary>
    /// Same flow as ReversePaymentCommand, but calls ReversePaymentExt and writes into the same
    /// kind of reversal view.
    /// </summary>
    public class ReversePaymentExtCommand : TabControlCommonAsyncCommand
    {
        private readonly ReversePaymentViewModel _reversePaymentViewModel;

        public ReversePaymentExtCommand(ReversePaymentViewModel reversePaymentViewModel, HeaderBarViewModel hedaerBarViewModel, JalreraLibApi jalreraLib)
            : base(hedaerBarViewModel, jalreraLib)
        {
            _reversePaymentViewModel = reversePaymentViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Runs only when IsStartedUp returns exactly 1.
            if (JalreraLib.IsStartedUp() == 1)
            {
                // Uses the same running and completed statuses as the plain reversal, so the
                // header cannot tell the two apart.
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_RUNNING.ToString();

                Lib.src.Model.ReversalResult reversalResult = await JalreraLib.ReversePaymentExt();

                // A null result leaves the header on "running" and keeps the earlier view values.
                if (reversalResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_REVERSAL_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    _reversePaymentViewModel.Result = reversalResult.Result;
                    _reversePaymentViewModel.ErrorCode = reversalResult.ErrorCode;
                    _reversePaymentViewModel.Message1 = reversalResult.Message1;
                    _reversePaymentViewModel.Message2 = reversalResult.Message2;
                    _reversePaymentViewModel.Message3 = reversalResult.Message3;
                    _reversePaymentViewModel.CardEntryMode = reversalResult.CardEntryMode;
                    _reversePaymentViewModel.CardHolderVerificationMethod = reversalResult.CardHolderVerificationMethod;
                    _reversePaymentViewModel.ReceiptIsPresent = reversalResult.ReceiptIsPresent;
                    // Only receipt and rows are null-checked, not responseBase.
                    if (reversalResult.responseBase.receipt != null && reversalResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Each row is written as its own CRLF-terminated line.
                        foreach (var receiptLine in reversalResult.responseBase.receipt.rows)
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
