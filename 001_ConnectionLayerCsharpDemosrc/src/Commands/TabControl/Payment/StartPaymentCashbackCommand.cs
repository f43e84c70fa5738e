/*
 * Reads the amount, the cashback amount and the selected pay-technology filter from the payment
 * view, awaits the library's cashback payment, and fills the same view's result fields and
 * receipt. The header bar status uses PosStatusJava member names, so it reads POS_PAYMENT_RUNNING
 * and then POS_PAYMENT_COMPLETED. Nothing changes when the library is not started. A null result
 * leaves the status at running and the view fields as they were.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Payment;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Payment
{
    /// <summary>
    /// Sends a payment with the pay-technology filter chosen in the view and its cashback amount,
    /// and shows the outcome fields and receipt. With no cashback it is a payment with filter.
    /// </summary>
    public class StartPaymentCashbackCommand : TabControlCommonAsyncCommand
    {
        /// <summary>
        /// Payment view that is the source of the amounts and filter and the target of the outcome
        /// fields.
        /// </summary>
        private readonly PaymentViewModel _paymentCashbackViewModel;

        public StartPaymentCashbackCommand(PaymentViewModel paymentCashbackViewModel, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
        {
            _paymentCashbackViewModel = paymentCashbackViewModel;
        }

        public async override Task ExecuteAsync(object? parameter)
        {
            // Only an IsStartedUp value of exactly 1 lets the payment start.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_RUNNING.ToString();

                int amount = _paymentCashbackViewModel.Amount;
                int cashbackAmount = _paymentCashbackViewModel.CashbackAmount;
                // With no filter selected, an empty name is sent.
                string payTechFilter = _paymentCashbackViewModel.PayTechFilterSelected?.Name ?? "";

                // No additional data in fields 47 and 48.
                PaymentResult paymentResult = await JalreraLib.PaymentCashback(amount, cashbackAmount, payTechFilter, "", "");

                if (paymentResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    // Outcome fields come from different parts of the result: the transaction
                    // result and receipt flag from responseBase, the verification method from
                    // receiptExtendedData, and the rest from the top level.
                    _paymentCashbackViewModel.Result = paymentResult.responseBase.transactionResult;
                    _paymentCashbackViewModel.ErrorCode = paymentResult.actionCode;
                    _paymentCashbackViewModel.Message1 = paymentResult.posMessage;
                    _paymentCashbackViewModel.CardEntryMode = paymentResult.technologyType;
                    _paymentCashbackViewModel.CardHolderVerificationMethod = paymentResult.receiptExtendedData.cvmr;
                    _paymentCashbackViewModel.ReceiptIsPresent = paymentResult.responseBase.isReceiptPresent;
                    // Receipt is cleared to an empty string when the result has no receipt or
                    // rows, so an earlier payment's receipt does not stay on show.
                    if (paymentResult.responseBase.receipt != null && paymentResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // One CRLF-terminated line per used row.
                        foreach (var receiptLine in paymentResult.responseBase.receipt.rows.Take(paymentResult.responseBase.receipt.numReceiptRows))
                        {
                            // With 12 rows and numReceiptRows 5, five lines are written and the
                            // remaining rows are skipped.
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _paymentCashbackViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _paymentCashbackViewModel.Receipt = "";
                }
            }
        }
    }
}
