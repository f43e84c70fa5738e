using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Payment;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Payment
{
    /// <summary>
    /// Holds the payment view model; this class defines no execution of its own, so running it does
    /// only what the base command does.
    /// </summary>
    public class StartPaymentCommand : TabControlCommonAsyncCommand
    {
        private readonly PaymentViewModel _paymentViewModel;

        public StartPaymentCommand(PaymentViewModel paymentViewModel, ViewModel.HeaderBar.HeaderBarViewModel hedaerBarViewModel, JalreraLibApi jalreraLib) : base(hedaerBarViewModel, jalreraLib)
        {
            _paymentViewModel = paymentViewModel;
        }
    }
}
