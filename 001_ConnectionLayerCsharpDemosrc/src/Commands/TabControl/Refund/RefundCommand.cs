/*
 * Runs a refund for the amount entered in the refund tab and shows the outcome there and in the
 * header bar. ExecuteAsync marks the header as running, awaits the library, and on a non-null
 * result sets the completed status and copies result fields and a receipt text into the view
 * model. The command is skipped unless the library reports it is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Refund;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using static System.Net.Mime.MediaTypeNames;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Refund
{
    public class RefundCommand : TabControlCommonAsyncCommand
    {
        private readonly RefundViewModel _refundViewModel;

        public RefundCommand(RefundViewModel refundViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _refundViewModel = refundViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // The command runs only when IsStartedUp returns exactly 1.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_RUNNING.ToString();

                int amount = _refundViewModel.Amount;

                // The amount is the only input, passed as the int from the view model with no
                // check here.
                Lib.src.Model.RefundResult refundResult = await JalreraLib.Refund(amount);

                // A null result leaves the running status in the header and the previous values in
                // the view.
                if (refundResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    _refundViewModel.Result = refundResult.responseBase.transactionResult;
                    _refundViewModel.ErrorCode = refundResult.actionCode;
                    _refundViewModel.Message1 = refundResult.posMessage;
                    _refundViewModel.CardEntryMode = refundResult.technologyType;
                    _refundViewModel.CardHolderVerificationMethod = refundResult.receiptExtendedData.cvmr;
                    _refundViewModel.ReceiptIsPresent = refundResult.responseBase.isReceiptPresent;
                    // If the receipt or its rows are null, Receipt is cleared to an empty string
                    // rather than left from an earlier refund.
                    if (refundResult.responseBase.receipt != null && refundResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // At most numReceiptRows lines are used, each ending with CRLF. Zero or a
                        // negative count yields an empty receipt.
                        foreach (var receiptLine in refundResult.responseBase.receipt.rows.Take(refundResult.responseBase.receipt.numReceiptRows))
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _refundViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _refundViewModel.Receipt = "";
                }
            } 

        }
    }
}
