/*
 * Fetches local totals from the payment library and shows them in the totals tab and header bar.
 * ExecuteAsync sets a local-totals-running status, awaits the library, and on a non-null result
 * sets the completed status, copies the overall figures, then the figures of the acquirer selected
 * in the view, and finally builds the receipt text. The acquirer used is the one selected when the
 * result arrives. Nothing happens unless the library reports it is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Totals;
using Connection.Layer.Csharp.Lib;
using System.Runtime.CompilerServices;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Totals
{
    /// <summary>
    /// The totals view model picks the acquirer entry to display and receives every figure.
    /// </summary>
    public class LocalTotalsCommand : TabControlCommonAsyncCommand
    {
        private readonly TotalsViewModel _localTotalsViewModel;

        public LocalTotalsCommand(TotalsViewModel totalsViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _localTotalsViewModel = totalsViewModel;
        }

        /// <summary>
        /// The parameter is not used.
        /// </summary>
        public async override Task ExecuteAsync(object parameter)
        {
            // The command runs only when IsStartedUp returns exactly 1; otherwise nothing changes.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_LOCAL_TOTALS_RUNNING.ToString();

                // The call takes no arguments.
                Lib.src.Model.TotalResult localTotalsResult = await JalreraLib.LocalTotals();
                // A null result leaves the header on "running" and keeps the old values in the view;
                // with no acquirer selected, only the acquirer fields keep theirs.
                if (localTotalsResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_LOCAL_TOTALS_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    // These overall fields are set whether or not an acquirer is selected.
                    _localTotalsViewModel.TotalResulType = localTotalsResult.TotalResulType;
                    _localTotalsViewModel.NumberOfAcquirer = localTotalsResult.NumberOfAcquirer;
                    _localTotalsViewModel.GlobalTotal = localTotalsResult.GlobalTotal;
                    // AcquirerIndexSelected is read only after the await, so its value at that
                    // moment picks the entry.
                    if (_localTotalsViewModel.AcquirerIndexSelected != null)
                    {
                        // Index is taken as a zero-based position in Acquirer and has to lie
                        // within it. For example, Index 2 reads the third entry. All lines below
                        // read that same entry again.
                        _localTotalsViewModel.AcquirerName = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].acquirerName;
                        _localTotalsViewModel.DCCOperationType = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].DCCOperationType;

                        // Totals and counts come in pairs for payments, tips, credit refunds and
                        // to-notify payments; reversals and cash back have a count only.
                        _localTotalsViewModel.PaymentTotals = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].PaymentTotals;
                        _localTotalsViewModel.PaymentNumber = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].PaymentNumber;

                        _localTotalsViewModel.ReversalNumber = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].ReversalNumber;

                        _localTotalsViewModel.CashBackCreditPaymentNumber = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].CashBackCreditPaymentNumber;

                        _localTotalsViewModel.TipCreditPaymentsTotals = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentsTotals;
                        _localTotalsViewModel.TipCreditPaymentNumber = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentNumber;

                        _localTotalsViewModel.CreditRefundsTotals = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsTotals;
                        _localTotalsViewModel.CreditRefundsNumber = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsNumber;

                        _localTotalsViewModel.ToNotifyPaymentsTotals = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentsTotals;
                        _localTotalsViewModel.ToNotifyPaymentNumber = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentNumber;

                        // AcquirerTotals is the selected acquirer's own figure, separate from
                        // GlobalTotal above.
                        _localTotalsViewModel.AcquirerTotals = localTotalsResult.Acquirer[_localTotalsViewModel.AcquirerIndexSelected.Index].AcquirerTotals;
                    }

                    // No result code or receipt flag is copied for totals, only the text. With a
                    // null receipt or null rows, Receipt becomes an empty string.
                    if (localTotalsResult.responseBase.receipt != null && localTotalsResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // At most numReceiptRows lines are used, each followed by CRLF. A count of
                        // 0 or less gives an empty receipt.
                        foreach (var receiptLine in localTotalsResult.responseBase.receipt.rows.Take(localTotalsResult.responseBase.receipt.numReceiptRows))
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _localTotalsViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _localTotalsViewModel.Receipt = "";
                }
            }

        }
    }
}
