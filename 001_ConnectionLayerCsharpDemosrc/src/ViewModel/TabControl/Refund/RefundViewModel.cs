/*
 * Backs the refund tab: a PosPayment holds the refund amount, typed as text, and the outcome of
 * the last refund, and the bindable properties read and write straight through to it. The single
 * refund command is given this view model, so it can reach Amount and the outcome properties, each
 * of which notifies only when its value changes. Text that is not an int never reaches the stored
 * amount.
 */
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Refund;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;
using System.Windows.Input;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Refund
{
    public class RefundViewModel : ViewModelBase
    {
        /// <summary>
        /// Same model type as the payment tab, but only RefundAmount and PosOperationResultBase are
        /// used here; it is set in the constructor and never replaced.
        /// </summary>
        private PosPayment? _posPayment;

        public RefundViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            // The command gets this view model plus the header bar and library object, so it can
            // reach Amount and the outcome setters.
            Refund = new RefundCommand(this, headerBarViewModel, jalreraLib);
            _posPayment = new PosPayment();
        }

        public string? RefundAmount
        {
            get => _posPayment.RefundAmount.ToString();
            set
            {
                // With 0 stored, typing "25" stores 25 and notifies; typing "2x" or clearing the
                // box fails int.TryParse, so nothing is stored and the box keeps showing the typed
                // text while the model still holds 0.
                if (_posPayment.RefundAmount.ToString() != value)
                {
                    if (int.TryParse(value, out var result))
                    {
                        _posPayment.RefundAmount = result;
                        OnPropertyChanged(nameof(RefundAmount));
                    }
                }
            }
        }

        public string? Receipt
        {
            // Receipt, Acquirer and Merchant are not copies: they read and write
            // PosOperationResultBase of the same model.
            get => _posPayment.PosOperationResultBase.Receipt;
            set
            {
                if (_posPayment.PosOperationResultBase.Receipt != value)
                {
                    _posPayment.PosOperationResultBase.Receipt = value;
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        public Acquirer? Acquirer
        {
            get => _posPayment.PosOperationResultBase.Acquirer;
            set
            {
                if (_posPayment.PosOperationResultBase.Acquirer != value)
                {
                    _posPayment.PosOperationResultBase.Acquirer = value;
                    OnPropertyChanged(nameof(Acquirer));
                }
            }
        }

        public Merchant? Merchant
        {
            get => _posPayment.PosOperationResultBase.Merchant;
            set
            {
                if (_posPayment.PosOperationResultBase.Merchant != value)
                {
                    _posPayment.PosOperationResultBase.Merchant = value;
                    OnPropertyChanged(nameof(Merchant));
                }
            }
        }

        /// <summary>
        /// The amount as the commands send it.
        /// </summary>
        public int Amount => _posPayment!.RefundAmount;

        /// <summary>
        /// Outcome fields of the last operation, written by the commands: the transaction result
        /// code, the host action code, the terminal message, the card technology, the cardholder
        /// verification results and whether a receipt came.
        /// </summary>
        public int Result
        {
            // An equal value is neither stored again nor notified, so the view refreshes only when
            // the result actually changes.
            get => _posPayment!.PosOperationResultBase.Result;
            set
            {
                if (_posPayment!.PosOperationResultBase.Result != value)
                {
                    _posPayment.PosOperationResultBase.Result = value;
                    OnPropertyChanged(nameof(Result));
                }
            }
        }

        public string? ErrorCode
        {
            get => _posPayment!.PosOperationResultBase.ErrorCode;
            set
            {
                if (_posPayment!.PosOperationResultBase.ErrorCode != value)
                {
                    _posPayment.PosOperationResultBase.ErrorCode = value;
                    OnPropertyChanged(nameof(ErrorCode));
                }
            }
        }

        public string? Message1
        {
            // Null and empty text are different values under string comparison, so switching
            // between them notifies.
            get => _posPayment!.PosOperationResultBase.Message1;
            set
            {
                if (_posPayment!.PosOperationResultBase.Message1 != value)
                {
                    _posPayment.PosOperationResultBase.Message1 = value;
                    OnPropertyChanged(nameof(Message1));
                }
            }
        }

        public int CardEntryMode
        {
            get => _posPayment!.PosOperationResultBase.CardEntryMode;
            set
            {
                if (_posPayment!.PosOperationResultBase.CardEntryMode != value)
                {
                    _posPayment.PosOperationResultBase.CardEntryMode = value;
                    OnPropertyChanged(nameof(CardEntryMode));
                }
            }
        }

        public string? CardHolderVerificationMethod
        {
            get => _posPayment!.PosOperationResultBase.CardHolderVerificationMethod;
            set
            {
                if (_posPayment!.PosOperationResultBase.CardHolderVerificationMethod != value)
                {
                    _posPayment.PosOperationResultBase.CardHolderVerificationMethod = value;
                    OnPropertyChanged(nameof(CardHolderVerificationMethod));
                }
            }
        }

        public int ReceiptIsPresent
        {
            // Kept as the int flag supplied; this class does not interpret it.
            get => _posPayment!.PosOperationResultBase.ReceiptIsPresent;
            set
            {
                if (_posPayment!.PosOperationResultBase.ReceiptIsPresent != value)
                {
                    _posPayment.PosOperationResultBase.ReceiptIsPresent = value;
                    OnPropertyChanged(nameof(ReceiptIsPresent));
                }
            }
        }

        /// <summary>
        /// Assigned once in the constructor; with no setter it never raises a change notification.
        /// </summary>
        public ICommand? Refund { get; }
    }
}
