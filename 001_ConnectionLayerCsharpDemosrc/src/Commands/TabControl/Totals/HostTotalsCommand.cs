/*
 * Fetches host totals from the payment library and shows them in the totals tab and header bar.
 * ExecuteAsync sets a host-totals-running status, awaits the library, and on a non-null result
 * sets the completed status, copies the overall figures, then the per-acquirer figures for the
 * acquirer selected in the view, and last the receipt text. Which acquirer is shown depends on
 * AcquirerIndexSelected at the time the result arrives. Nothing happens unless the library reports
 * it is started up.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Totals;
using Connection.Layer.Csharp.Lib;
using System.Runtime.CompilerServices;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Totals
{
    /// <summary>
    /// The totals view model chooses which acquirer entry to show and receives all the figures.
    /// </summary>
    public class HostTotalsCommand : TabControlCommonAsyncCommand
    {
        private readonly TotalsViewModel _hostTotalsViewModel;

        public HostTotalsCommand(TotalsViewModel totalsViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
            : base(headerBarViewModel, jalreraLib)
        {
            _hostTotalsViewModel = totalsViewModel;
        }

        /// <summary>
        /// The parameter is not used.
        /// </summary>
        public async override Task ExecuteAsync(object parameter)
        {
            // Any value other than 1 skips the command and leaves the header and view as they
            // were.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_HOST_TOTALS_RUNNING.ToString();

                // The call takes no arguments.
                Lib.src.Model.TotalResult hostTotalsResult = await JalreraLib.HostTotals();
                // A null result leaves the header on "running" and keeps the old values in the view;
                // with no acquirer selected, only the acquirer fields keep theirs.
                if (hostTotalsResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_HOST_TOTALS_COMPLETED.ToString();
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    // The overall type, acquirer count and global total are copied before, and
                    // independent of, the acquirer selection.
                    _hostTotalsViewModel.TotalResulType = hostTotalsResult.TotalResulType;
                    _hostTotalsViewModel.NumberOfAcquirer = hostTotalsResult.NumberOfAcquirer;
                    _hostTotalsViewModel.GlobalTotal = hostTotalsResult.GlobalTotal;
                    // The selection is read after the await, so a change made while the call ran
                    // decides the entry used.
                    if (_hostTotalsViewModel.AcquirerIndexSelected != null)
                    {
                        // Index is a zero-based position into Acquirer and must fall within it.
                        // For example, Index 0 reads the first acquirer. Each following line reads
                        // the same entry again.
                        _hostTotalsViewModel.AcquirerName = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].acquirerName;
                        _hostTotalsViewModel.DCCOperationType = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].DCCOperationType;

                        // Payment, tip, refund and to-notify figures come as a total plus a count;
                        // reversals and cash back carry only a count.
                        _hostTotalsViewModel.PaymentTotals = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].PaymentTotals;
                        _hostTotalsViewModel.PaymentNumber = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].PaymentNumber;

                        _hostTotalsViewModel.ReversalNumber = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].ReversalNumber;

                        _hostTotalsViewModel.CashBackCreditPaymentNumber = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].CashBackCreditPaymentNumber;

                        _hostTotalsViewModel.TipCreditPaymentsTotals = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentsTotals;
                        _hostTotalsViewModel.TipCreditPaymentNumber = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentNumber;

                        _hostTotalsViewModel.CreditRefundsTotals = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsTotals;
                        _hostTotalsViewModel.CreditRefundsNumber = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsNumber;

                        _hostTotalsViewModel.ToNotifyPaymentsTotals = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentsTotals;
                        _hostTotalsViewModel.ToNotifyPaymentNumber = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentNumber;

                        // AcquirerTotals belongs to the selected acquirer only, while GlobalTotal
                        // above is for the whole result.
                        _hostTotalsViewModel.AcquirerTotals = hostTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].AcquirerTotals;
                    }

                    // Only the receipt text is taken from responseBase here. A null receipt or
                    // null rows sets Receipt to an empty string.
                    if (hostTotalsResult.responseBase.receipt != null && hostTotalsResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // Take caps the lines at numReceiptRows, each with a CRLF after it. For
                        // example, 3 rows with a count of 8 still gives 3 lines.
                        foreach (var receiptLine in hostTotalsResult.responseBase.receipt.rows.Take(hostTotalsResult.responseBase.receipt.numReceiptRows))
                        {
                            receipt.Append(receiptLine.text);
                            receipt.Append("\r\n");
                        }
                        _hostTotalsViewModel.Receipt = receipt.ToString();
                    }
                    else
                        _hostTotalsViewModel.Receipt = "";
                }
            }

        }
    }
}
