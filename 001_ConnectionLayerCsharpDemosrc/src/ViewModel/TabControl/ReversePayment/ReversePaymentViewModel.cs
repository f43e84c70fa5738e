using Connection.Layer.Csharp.Demo.src.Commands.TabControl.ReversePayment;
using Connection.Layer.Csharp.Demo.src.Manager;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;
using System.Windows.Input;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.ReversePayment
{
    /// <summary>
    /// View model for the reverse payment tab; its two commands receive this instance, so they read
    /// and write the operation through these properties.
    /// </summary>
    public class ReversePaymentViewModel : ViewModelBase
    {
        private PosPayment? _posPayment;
        public ReversePaymentViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel hedaerBarViewModel)
        {
            ReversePayment = new ReversePaymentCommand(this, hedaerBarViewModel, jalreraLib);
            ReversePaymentExt = new ReversePaymentExtCommand(this, hedaerBarViewModel, jalreraLib);
            // The commands are built before the backing model exists; they must not touch these
            // properties from their constructors, or the getters would dereference a null model.
            _posPayment = new PosPayment();
        }

        /// <summary>
        /// Unlike the other tabs, the amount is bound as an int, so text conversion is left to the
        /// binding rather than to a TryParse in this setter.
        /// </summary>
        public int PaymentAmount
        {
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

        /// <summary>
        /// Receipt, acquirer and merchant live on the result part of the model; setting one raises
        /// a change only when the value differs, so writing the same value again does not refresh
        /// the view.
        /// </summary>
        public string? Receipt
        {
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

        public ICommand? ReversePayment { get; }
        public ICommand? ReversePaymentExt { get; }
    }
}
