/*
 * Backs the retroactive reversal tab: the identifying details of an earlier transaction are typed
 * in as text and kept in one PosRetroactiveReversal together with the outcome of the reversal. The
 * single command gets this view model, so it can reach the inputs and write the outcome properties
 * back. Unlike the other tabs, every input here, the amount included, is stored as a string with
 * no parsing or checking. Each setter compares first and notifies only when the value changes.
 */
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.RetroactiveReversePayment;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Other;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Refund;
using Connection.Layer.Csharp.Lib;
using System.Windows.Input;
using System.Xaml;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.RetroactiveReversePayment
{
    public class RetroactiveReversePaymentViewModel : ViewModelBase
    {
        /// <summary>
        /// Created in the constructor and never reassigned; every property dereferences it with the
        /// null-forgiving operator.
        /// </summary>
        private PosRetroactiveReversal? _posRetroactiveReversal;

        public RetroactiveReversePaymentViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            // Only one command serves this tab, so every input below belongs to that single
            // operation.
            RetroactiveReversePayment = new RetroactiveReversePaymentCommand(this, headerBarViewModel, jalreraLib);
            _posRetroactiveReversal = new PosRetroactiveReversal();
        }

        public string? CardPan
        {
            // Kept exactly as typed: no trimming, length check or digit check happens here.
            get => _posRetroactiveReversal!.CardPan;
            set
            {
                if (_posRetroactiveReversal!.CardPan != value)
                {
                    _posRetroactiveReversal.CardPan = value;
                    OnPropertyChanged(nameof(CardPan));
                }
            }
        }

        public string? Aiic
        {
            // Like CardPan, stored verbatim with no validation.
            get => _posRetroactiveReversal!.Aiic;
            set
            {
                if (_posRetroactiveReversal!.Aiic != value)
                {
                    _posRetroactiveReversal.Aiic = value;
                    OnPropertyChanged(nameof(Aiic));
                }
            }
        }

        public string? Amount
        {
            // A string here, unlike the int amounts of the other tabs: "12.50" and "1250" are both
            // kept exactly as typed, and any numeric conversion is left to whatever reads it.
            get => _posRetroactiveReversal!.Amount;
            set
            {
                if (_posRetroactiveReversal!.Amount != value)
                {
                    _posRetroactiveReversal.Amount = value;
                    OnPropertyChanged(nameof(Amount));
                }
            }
        }

        public string? AutCode
        {
            // Compared by string value, so retyping the same code raises no notification.
            get => _posRetroactiveReversal!.AutCode;
            set
            {
                if (_posRetroactiveReversal!.AutCode != value)
                {
                    _posRetroactiveReversal.AutCode = value;
                    OnPropertyChanged(nameof(AutCode));
                }
            }
        }

        public string? Stan
        {
            get => _posRetroactiveReversal!.Stan;
            set
            {
                // Stored verbatim, so leading zeros such as "000123" survive because no number
                // conversion takes place.
                if (_posRetroactiveReversal!.Stan != value)
                {
                    _posRetroactiveReversal.Stan = value;
                    OnPropertyChanged(nameof(Stan));
                }
            }
        }

        public string? Date
        {
            get => _posRetroactiveReversal!.Date;
            // Date and Time are separate strings with no date parsing, so any text is accepted and
            // no combined timestamp is formed here.
            set
            {
                if (_posRetroactiveReversal!.Date != value)
                {
                    _posRetroactiveReversal.Date = value;
                    OnPropertyChanged(nameof(Date));
                }
            }
        }

        public string? Time
        {
            get => _posRetroactiveReversal!.Time;
            set
            {
                if (_posRetroactiveReversal!.Time != value)
                {
                    _posRetroactiveReversal.Time = value;
                    OnPropertyChanged(nameof(Time));
                }
            }
        }

        public string? PreAuthCode
        {
            // Stored as typed, like the other identifiers of the earlier transaction.
            get => _posRetroactiveReversal!.PreAuthCode;
            set
            {
                if (_posRetroactiveReversal!.PreAuthCode != value)
                {
                    _posRetroactiveReversal.PreAuthCode = value;
                    OnPropertyChanged(nameof(PreAuthCode));
                }
            }
        }

        public string? Receipt
        {
            // The outcome properties from here on read and write PosOperationResultBase of the
            // same model, so inputs and result share one object.
            get => _posRetroactiveReversal!.PosOperationResultBase.Receipt;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.Receipt != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.Receipt = value;
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        public Acquirer? Acquirer
        {
            get => _posRetroactiveReversal!.PosOperationResultBase.Acquirer;
            // Acquirer and Merchant are swapped as whole objects; the setter only checks
            // inequality before replacing and notifying.
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.Acquirer != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.Acquirer = value;
                    OnPropertyChanged(nameof(Acquirer));
                }
            }
        }

        public Merchant? Merchant
        {
            get => _posRetroactiveReversal!.PosOperationResultBase.Merchant;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.Merchant != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.Merchant = value;
                    OnPropertyChanged(nameof(Merchant));
                }
            }
        }

        /// <summary>
        /// Outcome fields of the last operation, written by the commands: the transaction result
        /// code, the host action code, the card technology, the cardholder verification results
        /// and whether a receipt came.
        /// </summary>
        public int Result
        {
            // Writes and notifies only when the value differs, like every setter in this class.
            get => _posRetroactiveReversal!.PosOperationResultBase.Result;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.Result != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.Result = value;
                    OnPropertyChanged(nameof(Result));
                }
            }
        }

        public string? ErrorCode
        {
            get => _posRetroactiveReversal!.PosOperationResultBase.ErrorCode;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.ErrorCode != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.ErrorCode = value;
                    OnPropertyChanged(nameof(ErrorCode));
                }
            }
        }

        public int CardEntryMode
        {
            // An int as supplied; this class attaches no range or meaning to it.
            get => _posRetroactiveReversal!.PosOperationResultBase.CardEntryMode;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.CardEntryMode != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.CardEntryMode = value;
                    OnPropertyChanged(nameof(CardEntryMode));
                }
            }
        }

        public string? CardHolderVerificationMethod
        {
            // Nullable text; assigning null where text was stored counts as a change and notifies.
            get => _posRetroactiveReversal!.PosOperationResultBase.CardHolderVerificationMethod;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.CardHolderVerificationMethod != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.CardHolderVerificationMethod = value;
                    OnPropertyChanged(nameof(CardHolderVerificationMethod));
                }
            }
        }

        public int ReceiptIsPresent
        {
            // Int flag stored as given; an equal value is not rewritten.
            get => _posRetroactiveReversal!.PosOperationResultBase.ReceiptIsPresent;
            set
            {
                if (_posRetroactiveReversal!.PosOperationResultBase.ReceiptIsPresent != value)
                {
                    _posRetroactiveReversal.PosOperationResultBase.ReceiptIsPresent = value;
                    OnPropertyChanged(nameof(ReceiptIsPresent));
                }
            }
        }

        /// <summary>
        /// Get-only and set once in the constructor, so bindings keep the same command instance.
        /// </summary>
        public ICommand? RetroactiveReversePayment { get; }
    }
}
