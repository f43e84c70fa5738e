/*
 * Holds the totals tab's state as change-notifying properties: an acquirer choice list built once
 * in the constructor, the result fields of a totals run, and the three totals commands. Each
 * command receives this view model and the shared header bar view model at construction. Every
 * setter compares, stores, then raises PropertyChanged with the property's nameof. Assigning a
 * backing field directly therefore changes the value without refreshing the view.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Totals;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Totals
{
    /// <summary>
    /// View model for the totals tab; the local, daily and host totals commands share this
    /// instance and show the totals of the acquirer chosen in AcquirerIndexSelected.
    /// </summary>
    public class TotalsViewModel : ViewModelBase
    {
        /// <summary>
        /// Starts as the first list entry (Index 0) and afterwards changes only through the
        /// AcquirerIndexSelected setter. That setter accepts null, so it can become null if the
        /// view sets it so.
        /// </summary>
        private ComboBoxItem? _acquirerIndexSelected;
        private int _totalResulType;
        private int _numberOfAcquirer;
        private int _globalTotal;
        private string? _acquirerName;
        private int _dccOperationType;
        private int _paymentTotals;
        private int _paymentNumber;
        private int _reversalNumber;
        private int _cashBackCreditPaymentNumber;
        private int _tipCreditPaymentsTotals;
        private int _tipCreditPaymentNumber;
        private int _creditRefundsTotals;
        private int _creditRefundsNumber;
        private int _toNotifyPaymentsTotals;
        private int _toNotifyPaymentNumber;
        private int _acquirerTotals;
        private string? _receipt;

        /// <summary>
        /// The three commands are created before AcquirerIndex is filled. A command constructor
        /// that read AcquirerIndex or AcquirerIndexSelected would see null at this point.
        /// </summary>
        public TotalsViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            LocalTotals = new LocalTotalsCommand(this, headerBarViewModel, jalreraLib);
            DailyTotals = new DailyTotalsCommand(this, headerBarViewModel, jalreraLib);
            HostTotals = new HostTotalsCommand(this, headerBarViewModel, jalreraLib);

            // One entry per acquirer slot of a totals result (20), the first preselected.
            AcquirerIndex = new ObservableCollection<ComboBoxItem>(
                Enumerable.Range(0, 20).Select(index => new ComboBoxItem { Index = index, Name = index.ToString() }));
            // Sets the field, not the property, so no PropertyChanged is raised; the view reads
            // the value when it binds. FirstOrDefault could return null only for an empty list,
            // which Range(0, 20) cannot give.
            _acquirerIndexSelected = AcquirerIndex.FirstOrDefault();
        }

        /// <summary>
        /// Get-only, holding entries with Index 0 to 19 and the same number as Name. For example,
        /// the entry with Index 7 has Name "7".
        /// </summary>
        public ObservableCollection<ComboBoxItem> AcquirerIndex { get; }

        public ComboBoxItem? AcquirerIndexSelected
        {
            get => _acquirerIndexSelected;
            set
            {
                // ComboBoxItem does not override equality, so this compares references. A new
                // ComboBoxItem with the same Index and Name still counts as a change and raises
                // the event.
                if (_acquirerIndexSelected != value)
                {
                    _acquirerIndexSelected = value;
                    OnPropertyChanged(nameof(AcquirerIndexSelected));
                }
            }
        }

        /// <summary>
        /// The name is used as it stands. A binding path naming this property is a plain string, so
        /// renaming it breaks that binding without a compile error.
        /// </summary>
        public int TotalResulType
        {
            get => _totalResulType;
            set
            {
                if (_totalResulType != value)
                {
                    _totalResulType = value;
                    OnPropertyChanged(nameof(TotalResulType));
                }
            }
        }

        /// <summary>
        /// Every int result starts at 0 and every string result at null. Before the first totals
        /// run the tab shows zeros, and a real zero result looks the same as no result.
        /// </summary>
        public int NumberOfAcquirer
        {
            get => _numberOfAcquirer;
            set
            {
                if (_numberOfAcquirer != value)
                {
                    _numberOfAcquirer = value;
                    OnPropertyChanged(nameof(NumberOfAcquirer));
                }
            }
        }

        public int GlobalTotal
        {
            get => _globalTotal;
            set
            {
                if (_globalTotal != value)
                {
                    _globalTotal = value;
                    OnPropertyChanged(nameof(GlobalTotal));
                }
            }
        }

        /// <summary>
        /// String != compares text, so an equal string leaves the field unchanged and raises
        /// nothing, but going from null to "" does raise the event.
        /// </summary>
        public string? AcquirerName
        {
            get => _acquirerName;
            set
            {
                if (_acquirerName != value)
                {
                    _acquirerName = value;
                    OnPropertyChanged(nameof(AcquirerName));
                }
            }
        }

        public int DCCOperationType
        {
            get => _dccOperationType;
            set
            {
                if (_dccOperationType != value)
                {
                    _dccOperationType = value;
                    OnPropertyChanged(nameof(DCCOperationType));
                }
            }
        }

        public int PaymentTotals
        {
            get => _paymentTotals;
            set
            {
                if (_paymentTotals != value)
                {
                    _paymentTotals = value;
                    OnPropertyChanged(nameof(PaymentTotals));
                }
            }
        }

        public int PaymentNumber
        {
            get => _paymentNumber;
            set
            {
                if (_paymentNumber != value)
                {
                    _paymentNumber = value;
                    OnPropertyChanged(nameof(PaymentNumber));
                }
            }
        }

        public int ReversalNumber
        {
            get => _reversalNumber;
            set
            {
                if (_reversalNumber != value)
                {
                    _reversalNumber = value;
                    OnPropertyChanged(nameof(ReversalNumber));
                }
            }
        }

        public int CashBackCreditPaymentNumber
        {
            get => _cashBackCreditPaymentNumber;
            set
            {
                if (_cashBackCreditPaymentNumber != value)
                {
                    _cashBackCreditPaymentNumber = value;
                    OnPropertyChanged(nameof(CashBackCreditPaymentNumber));
                }
            }
        }

        public int TipCreditPaymentsTotals
        {
            get => _tipCreditPaymentsTotals;
            set
            {
                if (_tipCreditPaymentsTotals != value)
                {
                    _tipCreditPaymentsTotals = value;
                    OnPropertyChanged(nameof(TipCreditPaymentsTotals));
                }
            }
        }

        public int TipCreditPaymentNumber
        {
            get => _tipCreditPaymentNumber;
            set
            {
                if (_tipCreditPaymentNumber != value)
                {
                    _tipCreditPaymentNumber = value;
                    OnPropertyChanged(nameof(TipCreditPaymentNumber));
                }
            }
        }

        public int CreditRefundsTotals
        {
            get => _creditRefundsTotals;
            set
            {
                if (_creditRefundsTotals != value)
                {
                    _creditRefundsTotals = value;
                    OnPropertyChanged(nameof(CreditRefundsTotals));
                }
            }
        }

        public int CreditRefundsNumber
        {
            get => _creditRefundsNumber;
            set
            {
                if (_creditRefundsNumber != value)
                {
                    _creditRefundsNumber = value;
                    OnPropertyChanged(nameof(CreditRefundsNumber));
                }
            }
        }

        public int ToNotifyPaymentsTotals
        {
            get => _toNotifyPaymentsTotals;
            set
            {
                if (_toNotifyPaymentsTotals != value)
                {
                    _toNotifyPaymentsTotals = value;
                    OnPropertyChanged(nameof(ToNotifyPaymentsTotals));
                }
            }
        }

        public int ToNotifyPaymentNumber
        {
            get => _toNotifyPaymentNumber;
            set
            {
                if (_toNotifyPaymentNumber != value)
                {
                    _toNotifyPaymentNumber = value;
                    OnPropertyChanged(nameof(ToNotifyPaymentNumber));
                }
            }
        }

        public int AcquirerTotals
        {
            get => _acquirerTotals;
            set
            {
                if (_acquirerTotals != value)
                {
                    _acquirerTotals = value;
                    OnPropertyChanged(nameof(AcquirerTotals));
                }
            }
        }

        public string? Receipt
        {
            get => _receipt;
            set
            {
                if (_receipt != value)
                {
                    _receipt = value;
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        /// <summary>
        /// Created once in the constructor with this view model, so all three commands share one
        /// set of result properties; nothing here clears them between runs.
        /// </summary>
        public ICommand LocalTotals { get; }
        public ICommand DailyTotals { get; }
        public ICommand HostTotals { get; }
    }
}
