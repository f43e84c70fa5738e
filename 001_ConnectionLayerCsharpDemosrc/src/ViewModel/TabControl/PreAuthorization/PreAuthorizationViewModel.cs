/*
 * Backs the pre-authorization tab: the amount, the pre-authorization code and the outcome of the
 * last operation all live in one PosPreauthorization and are exposed as bindable properties. All
 * three commands get this view model, so they can read Amount and PreAuthorizationCode and write
 * the outcome setters, which notify the view. Each setter compares before writing so notification
 * fires only on a change, and the amount setter also ignores text that is not an int.
 */
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.PreAuthorization;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;
using System.Windows.Input;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.PreAuthorization
{
    public class PreAuthorizationViewModel : ViewModelBase
    {
        /// <summary>
        /// Created once in the constructor and never reassigned, which the null-forgiving accesses
        /// depend on.
        /// </summary>
        private PosPreauthorization? _posPreAuthorization;
        public PreAuthorizationViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            // All three commands share this view model, so the amount and code entered on the tab
            // are the same for whichever of them runs.
            PreAuthorization = new PreAuthorizationCommand(this, headerBarViewModel, jalreraLib);
            ClosePreAuthorization = new ClosePreAuthorizationCommand(this, headerBarViewModel, jalreraLib);
            IntegrativePreAuthorization = new IntegrativePreAuthorizationCommand(this, headerBarViewModel, jalreraLib);
            // Built after the commands; every property below dereferences it, so it has to exist
            // before the view first reads them.
            _posPreAuthorization = new PosPreauthorization();
        }

        public string?  PreAuthorizationAmount
        {
            get => _posPreAuthorization!.PreAuthorizationAmount.ToString();
            set
            {
                // Text is compared with the stored number's string form: with 500 stored, "500" is
                // a no-op, "750" stores 750 and notifies, and "7.5" or "" fails int.TryParse and
                // leaves 500 untouched.
                if (_posPreAuthorization!.PreAuthorizationAmount.ToString() != value)
                {
                    if (int.TryParse(value, out var result))
                    {
                        _posPreAuthorization.PreAuthorizationAmount = result;
                        OnPropertyChanged(nameof(PreAuthorizationAmount));
                    }
                }
            }
        }

        public string? PreAuthorizationCode
        {
            // Kept as text with no parsing or format check, so any string, null or empty included,
            // is stored as typed.
            get => _posPreAuthorization!.PreAuthorizationCode;
            set
            {
                if (_posPreAuthorization!.PreAuthorizationCode != value)
                {
                    _posPreAuthorization.PreAuthorizationCode = value;
                    OnPropertyChanged(nameof(PreAuthorizationCode));
                }
            }
        }


        public string? Receipt
        {
            // Receipt, Acquirer and Merchant write through to PosOperationResultBase of the same
            // model, so the tab shows exactly what was stored there.
            get => _posPreAuthorization!.PosOperationResultBase.Receipt;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.Receipt != value)
                {
                    _posPreAuthorization.PosOperationResultBase.Receipt = value;
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        public Acquirer? Acquirer
        {
            get => _posPreAuthorization!.PosOperationResultBase.Acquirer;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.Acquirer != value)
                {
                    _posPreAuthorization.PosOperationResultBase.Acquirer = value;
                    OnPropertyChanged(nameof(Acquirer));
                }
            }
        }

        public Merchant? Merchant
        {
            get => _posPreAuthorization!.PosOperationResultBase.Merchant;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.Merchant != value)
                {
                    _posPreAuthorization.PosOperationResultBase.Merchant = value;
                    OnPropertyChanged(nameof(Merchant));
                }
            }
        }

        /// <summary>
        /// The amount as the commands send it.
        /// </summary>
        public int Amount => _posPreAuthorization!.PreAuthorizationAmount;

        /// <summary>
        /// Outcome fields of the last operation, written by the commands: the transaction result
        /// code, the host action code, the terminal message, the card technology, the cardholder
        /// verification results and whether a receipt came.
        /// </summary>
        public int Result
        {
            // Like every outcome setter here, this one writes and notifies only when the new value
            // differs from the stored one.
            get => _posPreAuthorization!.PosOperationResultBase.Result;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.Result != value)
                {
                    _posPreAuthorization.PosOperationResultBase.Result = value;
                    OnPropertyChanged(nameof(Result));
                }
            }
        }

        public string? ErrorCode
        {
            get => _posPreAuthorization!.PosOperationResultBase.ErrorCode;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.ErrorCode != value)
                {
                    _posPreAuthorization.PosOperationResultBase.ErrorCode = value;
                    OnPropertyChanged(nameof(ErrorCode));
                }
            }
        }

        public string? Message1
        {
            // Message1 is nullable; setting null over existing text counts as a change and
            // notifies.
            get => _posPreAuthorization!.PosOperationResultBase.Message1;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.Message1 != value)
                {
                    _posPreAuthorization.PosOperationResultBase.Message1 = value;
                    OnPropertyChanged(nameof(Message1));
                }
            }
        }

        public int CardEntryMode
        {
            // Stored as the int supplied; this class gives the number no meaning or range.
            get => _posPreAuthorization!.PosOperationResultBase.CardEntryMode;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.CardEntryMode != value)
                {
                    _posPreAuthorization.PosOperationResultBase.CardEntryMode = value;
                    OnPropertyChanged(nameof(CardEntryMode));
                }
            }
        }

        public string? CardHolderVerificationMethod
        {
            get => _posPreAuthorization!.PosOperationResultBase.CardHolderVerificationMethod;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.CardHolderVerificationMethod != value)
                {
                    _posPreAuthorization.PosOperationResultBase.CardHolderVerificationMethod = value;
                    OnPropertyChanged(nameof(CardHolderVerificationMethod));
                }
            }
        }

        public int ReceiptIsPresent
        {
            get => _posPreAuthorization!.PosOperationResultBase.ReceiptIsPresent;
            set
            {
                if (_posPreAuthorization!.PosOperationResultBase.ReceiptIsPresent != value)
                {
                    _posPreAuthorization.PosOperationResultBase.ReceiptIsPresent = value;
                    OnPropertyChanged(nameof(ReceiptIsPresent));
                }
            }
        }

        /// <summary>
        /// Assigned once in the constructor and get-only, so bindings keep the same command objects
        /// for the view model's lifetime.
        /// </summary>
        public ICommand? PreAuthorization { get; }
        public ICommand? ClosePreAuthorization { get; }
        public ICommand? IntegrativePreAuthorization { get; }
    }
}
