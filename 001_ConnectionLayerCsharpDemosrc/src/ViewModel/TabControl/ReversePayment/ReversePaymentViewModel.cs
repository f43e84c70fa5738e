/*
 * Backs the reversal tab: the payment amount and the outcome of the last reversal live in one
 * PosPayment, while additional data fields 47 and 48 are kept in their own fields. Both commands
 * get this view model, so the plain reversal and the one that sends the extra fields share the
 * same amount and outcome properties. Every setter writes and notifies only when the value
 * changes.
 */
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.ReversePayment;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;
using System.Windows.Input;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.ReversePayment
{
    public class ReversePaymentViewModel : ViewModelBase
    {
        /// <summary>
        /// Set in the constructor and never replaced; both commands report into its
        /// PosOperationResultBase, so whichever writes last overwrites what the other stored.
        /// </summary>
        private PosPayment? _posPayment;
        /// <summary>
        /// Start as empty strings rather than null, so reading them before any edit gives "" and
        /// the non-nullable properties hold.
        /// </summary>
        private string _addDataField47 = "";
        private string _addDataField48 = "";
        public ReversePaymentViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            ReversePayment = new ReversePaymentCommand(this, headerBarViewModel, jalreraLib);
            ReversePaymentExt = new ReversePaymentExtCommand(this, headerBarViewModel, jalreraLib);
            _posPayment = new PosPayment();
        }

        public int PaymentAmount
        {
            // Unlike the payment tab, the amount is an int property, so the view's binding does
            // the text conversion, and input it cannot convert never reaches this setter.
            get => _posPayment!.PaymentAmount;
            set
            {
                if (_posPayment!.PaymentAmount != value)
                {
                    _posPayment.PaymentAmount = value;
                    OnPropertyChanged(nameof(PaymentAmount));
                }
            }
        }

        public string? Receipt
        {
            // Receipt, Acquirer and Merchant read and write the model's PosOperationResultBase
            // directly, so the outcome has a single home.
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
        /// Additional data fields 47 and 48 sent by the reversal with fields.
        /// </summary>
        public string AddDataField47
        {
            get => _addDataField47;
            set
            {
                // Compared by string value: retyping identical text does not notify, while
                // changing "" to any text does.
                if (_addDataField47 != value)
                {
                    _addDataField47 = value;
                    OnPropertyChanged(nameof(AddDataField47));
                }
            }
        }

        public string AddDataField48
        {
            get => _addDataField48;
            set
            {
                // Same rule as field 47; the two fields are independent and either can stay empty.
                if (_addDataField48 != value)
                {
                    _addDataField48 = value;
                    OnPropertyChanged(nameof(AddDataField48));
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
            // Equal values are skipped, so a reversal returning the same result as before does not
            // refresh the view.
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

        public int CardEntryMode
        {
            // Stored as the int supplied; no range or meaning is applied here.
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
                // Null and empty differ under string comparison, so moving between them notifies.
                if (_posPayment!.PosOperationResultBase.CardHolderVerificationMethod != value)
                {
                    _posPayment.PosOperationResultBase.CardHolderVerificationMethod = value;
                    OnPropertyChanged(nameof(CardHolderVerificationMethod));
                }
            }
        }

        public int ReceiptIsPresent
        {
            // Int flag kept as given; this class does not interpret it.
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
        /// Both commands are created once in the constructor and exposed get-only, and they act on
        /// the same view model instance.
        /// </summary>
        public ICommand? ReversePayment { get; }
        public ICommand? ReversePaymentExt { get; }
    }
}
