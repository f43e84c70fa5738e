/*
 * Runs a close of a pre-authorization through the payment library and shows the outcome in the
 * pre-authorization tab and the header bar. ExecuteAsync reads the amount and pre-authorization
 * code from the view model, puts a running status in the header, awaits the library, and then
 * copies the result fields and a receipt text back into the same view model. Nothing at all
 * happens unless the library reports it is started up.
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
    /// <summary>
    /// The view model is both where the inputs come from and where the results go. The header bar
    /// and library are handed to the base class, whose HeaderBar and JalreraLib members
    /// ExecuteAsync uses.
    /// </summary>
    public class ClosePreAuthorizationCommand : TabControlCommonAsyncCommand
    {
        private readonly PreAuthorizationViewModel _preAuthorizationViewModel;

        public ClosePreAuthorizationCommand(PreAuthorizationViewModel preAuthorizationViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _preAuthorizationViewModel = preAuthorizationViewModel;
        }

        /// <summary>
        /// The parameter is not used; all input comes from the view model.
        /// </summary>
        public async override Task ExecuteAsync(object parameter)
        {
            // IsStartedUp must return exactly 1. Any other value skips the whole command, so the
            // header status is left as it was.
            if (JalreraLib.IsStartedUp() == 1)
            {
                // Set before the await so the header shows progress while the call runs. Both
                // branches below overwrite it.
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_RUNNING.ToString();

                int amount = _preAuthorizationViewModel.Amount;

                Lib.src.Model.PreAuthorizationResult preAuthorizationResult = await JalreraLib.ClosePreAuthorization(amount, _preAuthorizationViewModel.PreAuthorizationCode, "", "");

                // A null result shows an error in the header and does not change the view.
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
                    if (preAuthorizationResult.responseBase.receipt != null && preAuthorizationResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Take caps the lines at numReceiptRows. With 5 rows and numReceiptRows 3,
                        // three lines are used. With 2 rows and 3, it stops at 2. With 0 or less,
                        // the receipt is empty. Every line ends with CRLF, the last one too.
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
                else
                {
                    // This is written as a literal string rather than taken from PosStatusJava.
                    // The POS event is still read, so the header shows what GetPosEvent returns
                    // even on failure.
                    HeaderBar.PosStatus = "POS_PAYMENT_ERROR";
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                }
            } 

        }
    }
}
