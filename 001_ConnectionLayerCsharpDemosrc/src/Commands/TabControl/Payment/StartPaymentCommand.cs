/*
 * Reads the amount from the payment view, awaits the library's plain payment, and fills the view's
 * result fields and receipt. The header bar status comes from PosStatusJava member names and reads
 * POS_PAYMENT_RUNNING, then POS_PAYMENT_COMPLETED. With the library not started nothing happens. A
 * null result leaves the status at running and the view untouched.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Payment;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Payment
{
    /// <summary>
    /// Sends a plain payment for the amount entered in the view and shows the outcome fields and
    /// receipt.
    /// </summary>
    public class StartPaymentCommand : TabControlCommonAsyncCommand
    {
        /// <summary>
        /// Payment view: Amount is its only input here, and the outcome fields and Receipt are
        /// written back to it.
        /// </summary>
        private readonly PaymentViewModel _paymentViewModel;

        public StartPaymentCommand(PaymentViewModel paymentViewModel, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
        {
            _paymentViewModel = paymentViewModel;
        }

        public async override Task ExecuteAsync(object? parameter)
        {
            // Only an IsStartedUp value of exactly 1 lets the payment start.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_RUNNING.ToString();

                int amount = _paymentViewModel.Amount;

                // Online flag 0 and no additional data in fields 47 and 48.
                PaymentResult paymentResult = await JalreraLib.Payment(amount, 0, "", "");

                if (paymentResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    // The transaction result and receipt flag come from responseBase, the
                    // verification method from receiptExtendedData, and the error code, message
                    // and entry mode from the result itself.
                    _paymentViewModel.Result = paymentResult.responseBase.transactionResult;
                    _paymentViewModel.ErrorCode = paymentResult.actionCode;
                    _paymentViewModel.Message1 = paymentResult.posMessage;
                    _paymentViewModel.CardEntryMode = paymentResult.technologyType;
                    _paymentViewModel.CardHolderVerificationMethod = paymentResult.receiptExtendedData.cvmr;
                    _paymentViewModel.ReceiptIsPresent = paymentResult.responseBase.isReceiptPresent;
                    // A missing receipt or row list sets Receipt to an empty string, replacing any
                    // receipt from an earlier run.
                    if (paymentResult.responseBase.receipt != null && paymentResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // One CRLF-terminated line per used row.
                        foreach (var receiptLine in paymentResult.responseBase.receipt.rows.Take(paymentResult.responseBase.receipt.numReceiptRows))
                        {
                            // Take caps the loop at numReceiptRows. A count larger than the row
                            // list writes every row, and zero or a negative count writes none.
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _paymentViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _paymentViewModel.Receipt = "";
                }
            }
        }
    }
}
