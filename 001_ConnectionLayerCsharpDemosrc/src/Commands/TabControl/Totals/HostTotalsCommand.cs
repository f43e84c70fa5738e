using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Totals;
using Connection.Layer.Csharp.Lib;
using System.Runtime.CompilerServices;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Totals
{
    /// <summary>
    /// Same flow as the daily totals command, but asks the terminal for host totals.
    /// </summary>
    public class HostTotalsCommand : TabControlCommonAsyncCommand
    {
        private readonly TotalsViewModel _hostTotalsViewModel;

        public HostTotalsCommand(TotalsViewModel totalsViewModel, HeaderBarViewModel hedaerBarViewModel, JalreraLibApi jalreraLib)
            : base(hedaerBarViewModel, jalreraLib)
        {
            _hostTotalsViewModel = totalsViewModel;
        }

        public async override Task ExecuteAsync(object parameter)
        {
            // Only a return value of exactly 1 counts as started; otherwise the command does
            // nothing.
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = PosStatusJava.POS_HOST_TOTALS_RUNNING.ToString();

                Lib.src.Model.TotalResult localTotalsResult = await JalreraLib.HostTotals();
                // A null result leaves the header on "running" and keeps the old values in the view;
                // with no acquirer selected, only the acquirer fields keep theirs.
                if (localTotalsResult != null)
                {
                    HeaderBar.PosStatus = PosStatusJava.POS_HOST_TOTALS_COMPLETED.ToString();
                    // Read after the await, so it shows the event from this host totals request.
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    _hostTotalsViewModel.TotalResulType = localTotalsResult.TotalResulType;
                    _hostTotalsViewModel.NumberOfAcquirer = localTotalsResult.NumberOfAcquirer;
                    _hostTotalsViewModel.GlobalTotal = localTotalsResult.GlobalTotal;
                    if (_hostTotalsViewModel.AcquirerIndexSelected != null)
                    {
                        // Index is used on Acquirer without a range check; a selection beyond the
                        // returned acquirers throws after the header is set to completed.
                        _hostTotalsViewModel.AcquirerName = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].acquirerName;
                        _hostTotalsViewModel.DCCOperationType = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].DCCOperationType;

                        _hostTotalsViewModel.PaymentTotals = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].PaymentTotals;
                        _hostTotalsViewModel.PaymentNumber = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].PaymentNumber;

                        _hostTotalsViewModel.ReversalNumber = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].ReversalNumber;

                        _hostTotalsViewModel.CashBackCreditPaymentNumber = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].CashBackCreditPaymentNumber;

                        _hostTotalsViewModel.TipCreditPaymentsTotals = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentsTotals;
                        _hostTotalsViewModel.TipCreditPaymentNumber = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].TipCreditPaymentNumber;

                        _hostTotalsViewModel.CreditRefundsTotals = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsTotals;
                        _hostTotalsViewModel.CreditRefundsNumber = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].CreditRefundsNumber;

                        _hostTotalsViewModel.ToNotifyPaymentsTotals = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentsTotals;
                        _hostTotalsViewModel.ToNotifyPaymentNumber = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].ToNotifyPaymentNumber;

                        _hostTotalsViewModel.AcquirerTotals = localTotalsResult.Acquirer[_hostTotalsViewModel.AcquirerIndexSelected.Index].AcquirerTotals;
                    }

                    // responseBase is dereferenced unchecked; only receipt and rows are tested for
                    // null.
                    if (localTotalsResult.responseBase.receipt != null && localTotalsResult.responseBase.receipt.rows != null)
                    {
                        var receipt = new System.Text.StringBuilder();
                        // One CRLF-terminated line per row, so three rows give three lines each
                        // ending in "\r\n".
                        foreach (var receiptLine in localTotalsResult.responseBase.receipt.rows.Take(localTotalsResult.responseBase.receipt.numReceiptRows))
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
