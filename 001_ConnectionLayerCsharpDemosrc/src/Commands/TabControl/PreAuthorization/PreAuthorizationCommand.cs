/*
 * Starts a new pre-authorization for the amount in the view model and shows the outcome in the
 * pre-authorization tab and header bar. ExecuteAsync sets a running status, awaits the library,
 * and on a non-null result sets the completed status and copies the result fields and receipt text
 * into the view model. The command is skipped entirely unless the library reports it is started
 * up.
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
    public class PreAuthorizationCommand : TabControlCommonAsyncCommand
    {
        private readonly PreAuthorizationViewModel _preAuthorizationViewModel;

        public PreAuthorizationCommand(PreAuthorizationViewModel preAuthorizationViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _preAuthorizationViewModel = preAuthorizationViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Any value other than 1 skips the command without touching the header.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_RUNNING.ToString();

                int amount = _preAuthorizationViewModel.Amount;

                // Only the amount goes to the library; the view model's PreAuthorizationCode is
                // not sent here.
                Lib.src.Model.PreAuthorizationResult preAuthorizationResult = await JalreraLib.PreAuthorization(amount, "", "");

                // On a null result the header keeps the running status and the view keeps its
                // previous values.
                if (preAuthorizationResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_PAYMENT_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
                    // ErrorCode receives actionCode and Message1 the posMessage.
                    // CardHolderVerificationMethod comes from receiptExtendedData, which must be
                    // non-null whenever the result is.
                    _preAuthorizationViewModel.Result = preAuthorizationResult.responseBase.transactionResult;
                    _preAuthorizationViewModel.ErrorCode = preAuthorizationResult.actionCode;
                    _preAuthorizationViewModel.Message1 = preAuthorizationResult.posMessage;
                    _preAuthorizationViewModel.CardEntryMode = preAuthorizationResult.technologyType;
                    _preAuthorizationViewModel.CardHolderVerificationMethod = preAuthorizationResult.receiptExtendedData.cvmr;
                    _preAuthorizationViewModel.ReceiptIsPresent = preAuthorizationResult.responseBase.isReceiptPresent;
                    if (preAuthorizationResult.responseBase.receipt != null && preAuthorizationResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Take limits the lines to numReceiptRows: 3 rows with numReceiptRows 5
                        // still gives 3 lines, and each line is followed by CRLF.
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
