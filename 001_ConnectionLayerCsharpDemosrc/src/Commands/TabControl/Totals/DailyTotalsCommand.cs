/*
 * Fetches daily totals from the payment library and shows them in the totals tab and header bar.
 * ExecuteAsync sets a daily-totals-running status, awaits the library, and on a non-null result
 * sets the completed status, copies the overall figures, then copies the per-acquirer figures for
 * the acquirer selected in the view, and finally builds the receipt text. The acquirer fields
 * depend on AcquirerIndexSelected as it stands when the result arrives. Nothing happens unless the
 * library reports it is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Totals;
using Connection.Layer.Csharp.Lib;
using System.Runtime.CompilerServices;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Totals
{
    /// <summary>
    /// The totals view model both chooses which acquirer to show and receives every figure.
    /// </summary>
    public class DailyTotalsCommand : TabControlCommonAsyncCommand
    {
        private readonly TotalsViewModel _dailyTotalsViewModel;

        public DailyTotalsCommand(TotalsViewModel totalsViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _dailyTotalsViewModel = totalsViewModel;
        }

        /// <summary>
        /// The parameter is not used.
        /// </summary>
        public async override Task ExecuteAsync(object parameter)
        {
            // Only a return of exactly 1 lets the command run; otherwise nothing is changed.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_DAILY_TOTALS_RUNNING.ToString();

                // The call takes no arguments.
                Lib.src.Model.TotalResult dailyTotalsResult = await JalreraLib.DailyTotals();

                // A null result leaves the header on "running" and keeps the old values in the view;
                // with no acquirer selected, only the acquirer fields keep theirs.
                if (dailyTotalsResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_DAILY_TOTALS_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    // These three overall fields are copied whether or not an acquirer is
                    // selected.
                    _dailyTotalsViewModel.TotalResulType = dailyTotalsResult.TotalResulType;
                    _dailyTotalsViewModel.NumberOfAcquirer = dailyTotalsResult.NumberOfAcquirer;
                    _dailyTotalsViewModel.GlobalTotal = dailyTotalsResult.GlobalTotal;
                    // AcquirerIndexSelected is read after the await, so whatever the user selected
                    // while the call ran is the entry used.
                    if (_dailyTotalsViewModel.AcquirerIndexSelected != null)
                    {
                        // Index is used as a zero-based position in Acquirer and must be within
                        // its bounds. For example, Index 1 reads the second entry. Every line
                        // below indexes that same entry again.
                        _dailyTotalsViewModel.AcquirerName = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].acquirerName;
                        _dailyTotalsViewModel.DCCOperationType = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].DCCOperationType;

                        // Each total is paired with its count. Reversals and cash back have only a
                        // count here.
                        _dailyTotalsViewModel.PaymentTotals = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].PaymentTotals;
                        _dailyTotalsViewModel.PaymentNumber = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].PaymentNumber;

                        _dailyTotalsViewModel.ReversalNumber = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].ReversalNumber;

                        _dailyTotalsViewModel.CashBackCreditPaymentNumber = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].CashBackCreditPaymentNumber;

                        _dailyTotalsViewModel.TipCreditPaymentsTotals = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentsTotals;
                        _dailyTotalsViewModel.TipCreditPaymentNumber = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentNumber;

                        _dailyTotalsViewModel.CreditRefundsTotals = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsTotals;
                        _dailyTotalsViewModel.CreditRefundsNumber = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsNumber;

                        _dailyTotalsViewModel.ToNotifyPaymentsTotals = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentsTotals;
                        _dailyTotalsViewModel.ToNotifyPaymentNumber = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentNumber;

                        // AcquirerTotals is the last per-acquirer field copied; GlobalTotal above
                        // covers the whole result.
                        _dailyTotalsViewModel.AcquirerTotals = dailyTotalsResult.Acquirer[_dailyTotalsViewModel.AcquirerIndexSelected.Index].AcquirerTotals;
                    }

                    // Totals results have no result code or receipt flag copied; only the receipt
                    // text is taken. A null receipt or null rows clears Receipt to an empty
                    // string.
                    if (dailyTotalsResult.responseBase.receipt != null && dailyTotalsResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // At most numReceiptRows lines are joined, each followed by CRLF. For
                        // example, 10 rows with a count of 7 gives 7 lines.
                        foreach (var receiptLine in dailyTotalsResult.responseBase.receipt.rows.Take(dailyTotalsResult.responseBase.receipt.numReceiptRows))
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _dailyTotalsViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _dailyTotalsViewModel.Receipt = "";
                }
            }

        }
    }
}
