/*
 * Sends an integrative authorization for an existing pre-authorization and shows the outcome in
 * the pre-authorization tab and header bar. ExecuteAsync takes the amount and pre-authorization
 * code from the view model, marks the header as running, awaits the library call, then fills the
 * view model with the result fields and the receipt text. The command does nothing unless the
 * library reports it is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.PreAuthorization;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using static System.Net.Mime.MediaTypeNames;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.PreAuthorization
{
    public class IntegrativePreAuthorizationCommand : TabControlCommonAsyncCommand
    {
        private readonly PreAuthorizationViewModel _preAuthorizationViewModel;

        public IntegrativePreAuthorizationCommand(PreAuthorizationViewModel preAuthorizationViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _preAuthorizationViewModel = preAuthorizationViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Only a return of exactly 1 lets the command run; otherwise neither header nor view
            // changes.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_RUNNING.ToString();

                int amount = _preAuthorizationViewModel.Amount;

                // Both the amount and the code come straight from the view model with no check
                // here. Two empty strings fill the last two arguments.
                Lib.src.Model.PreAuthorizationResult preAuthorizationResult = await JalreraLib.IntegrativeAuthorization(amount, _preAuthorizationViewModel.PreAuthorizationCode, "", "");

                // A null result changes nothing here: the header stays on the running status set
                // above and the view keeps its old values.
                if (preAuthorizationResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    _preAuthorizationViewModel.Result = preAuthorizationResult.responseBase.transactionResult;
                    _preAuthorizationViewModel.ErrorCode = preAuthorizationResult.actionCode;
                    _preAuthorizationViewModel.Message1 = preAuthorizationResult.posMessage;
                    _preAuthorizationViewModel.CardEntryMode = preAuthorizationResult.technologyType;
                    _preAuthorizationViewModel.CardHolderVerificationMethod = preAuthorizationResult.receiptExtendedData.cvmr;
                    _preAuthorizationViewModel.ReceiptIsPresent = preAuthorizationResult.responseBase.isReceiptPresent;
                    // Both receipt and its rows must be non-null to build text. Otherwise Receipt
                    // is set to an empty string, so no receipt from an earlier call stays on
                    // screen.
                    if (preAuthorizationResult.responseBase.receipt != null && preAuthorizationResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // At most numReceiptRows lines are joined, each followed by CRLF. For
                        // example, 4 rows with numReceiptRows 2 gives two lines.
                        foreach (var receiptLine in preAuthorizationResult.responseBase.receipt.rows.Take(preAuthorizationResult.responseBase.receipt.numReceiptRows))
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _preAuthorizationViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _preAuthorizationViewModel.Receipt = "";
                }
            } 

        }
    }
}
