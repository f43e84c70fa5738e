/*
 * Backs the payment tab: the entered amounts and the outcome of the last operation live in one
 * PosPayment and are exposed as bindable properties, while the chosen payment technology sits in
 * its own field. Both commands get this view model, so they can read Amount, CashbackAmount and
 * PayTechFilterSelected and write the outcome setters, which then notify the view. Every setter
 * compares first and notifies only on a change, and the amount setters also drop text that is not
 * an int.
 */
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.PreAuthorization;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Payment;
namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Payment
{
    public class PaymentViewModel : ViewModelBase
    {
        /// <summary>
        /// Single model for inputs and results; it is created in the constructor and never
        /// reassigned, which the null-forgiving accesses rely on.
        /// </summary>
        private PosPayment? _posPayment;
        /// <summary>
        /// Kept apart from the model, so replacing PayTechFilter neither changes nor clears the
        /// selection.
        /// </summary>
        private ComboBoxItem? _itemSelected;

        public PaymentViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            // Each command receives this view model and the header bar along with the library
            // object.
            StartPayment = new StartPaymentCommand(this, headerBarViewModel,jalreraLib);
            StartPaymentCashback = new StartPaymentCashbackCommand(this,headerBarViewModel,jalreraLib);
            
            // The two technology choices are fixed here, and Index follows list order, 0 then 1.
            _posPayment = new PosPayment
            {
                ComboBoxItems = new ObservableCollection<ComboBoxItem>()
                {
                    new ComboBoxItem { Index = 0, Name = "F800" },
                    new ComboBoxItem { Index = 1, Name = "F400" }
                }
            };

            // Preselects the Index 0 entry so a selection exists before the user touches the combo
            // box; FirstOrDefault would give null only for an empty list.
            _itemSelected = _posPayment.ComboBoxItems.FirstOrDefault();
        }

        public string? PaymentAmount
        {
            get => _posPayment!.PaymentAmount.ToString();
            set
            {
                // Compares text forms: with 150 stored, typing "150" does nothing, "200" stores
                // 200 and notifies, and "20a" or an empty box fails TryParse and is ignored,
                // leaving 150. Text like "0150" differs from "150" yet parses to the same number,
                // so it is stored again and notification fires.
                if (_posPayment!.PaymentAmount.ToString() != value) 
                {
                    if (int.TryParse(value, out int result))
                    {
                        _posPayment.PaymentAmount = result;
                        OnPropertyChanged(nameof(PaymentAmount));
                    }
                }
            }
        }

        public string? PaymentCashbackAmount
        {
            get => _posPayment!.PaymentCashbackAmount.ToString();
            set
            {
                // Same rule as PaymentAmount: only text that parses as an int replaces the stored
                // cashback, and a leading sign is accepted, so "-5" stores -5.
                if (_posPayment!.PaymentCashbackAmount.ToString() != value)
                {
                    if (int.TryParse(value, out int result))
                    {
                        _posPayment.PaymentCashbackAmount = result;
                        OnPropertyChanged(nameof(PaymentCashbackAmount));
                    }
                }
            }
        }

        public ObservableCollection<ComboBoxItem>? PayTechFilter
        {
            // Hands out the model's own list, so items added to it later show up in the combo box
            // through ObservableCollection notifications.
            get => _posPayment!.ComboBoxItems;
            set
            {
                if (_posPayment!.ComboBoxItems != value)
                {
                    _posPayment.ComboBoxItems = value;
                    OnPropertyChanged(nameof(PayTechFilter));
                }
            }
        }

        public ComboBoxItem? PayTechFilterSelected
        {
            get => _itemSelected;
            set
            {
                if (_itemSelected != value)
                {
                    _itemSelected = value;
                    OnPropertyChanged(nameof(PayTechFilterSelected));
                }
            }
        }

        public string? Receipt
        {
            // Receipt, Acquirer and Merchant read and write straight through to the model's
            // PosOperationResultBase, so no separate copy can drift from it.
            get => _posPayment!.PosOperationResultBase.Receipt;
            set
            {
                if (_posPayment!.PosOperationResultBase.Receipt != value)
                {
                    _posPayment.PosOperationResultBase.Receipt = value;
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        public Acquirer? Acquirer
        {
            get => _posPayment!.PosOperationResultBase.Acquirer;
            set
            {
                if (_posPayment!.PosOperationResultBase.Acquirer != value)
                {
                    _posPayment.PosOperationResultBase.Acquirer = value;
                    OnPropertyChanged(nameof(Acquirer));
                }
            }
        }

        public Merchant? Merchant
        {
            get => _posPayment!.PosOperationResultBase.Merchant;
            set
            {
                if (_posPayment!.PosOperationResultBase.Merchant != value)
                {
                    _posPayment.PosOperationResultBase.Merchant = value;
                    OnPropertyChanged(nameof(Merchant));
                }
            }
        }

        /// <summary>
        /// The amounts as the commands send them.
        /// </summary>
        public int Amount => _posPayment!.PaymentAmount;

        /// <summary>
        /// Cashback as an int, read from the same model field that PaymentCashbackAmount edits as
        /// text.
        /// </summary>
        public int CashbackAmount => _posPayment!.PaymentCashbackAmount;

        /// <summary>
        /// Outcome fields of the last operation, written by the commands: the transaction result
        /// code, the host action code, the terminal message, the card technology, the cardholder
        /// verification results and whether a receipt came.
        /// </summary>
        public int Result
        {
            // All outcome setters below follow one rule: write into PosOperationResultBase only
            // when the value differs, then notify, so the same result coming back from a second
            // run does not refresh the view.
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
        /// Get-only and assigned once in the constructor, so the view binds to the same command
        /// objects for the life of this view model.
        /// </summary>
        public ICommand? StartPayment { get; }
        public ICommand? StartPaymentCashback { get; }
    }
}
