using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Payment;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Payment
{
    /// <summary>
    /// Holds the view model for a cashback payment; this class defines no execution of its own, so
    /// running it does only what the base command does.
    /// </summary>
    public class StartPaymentCashbackCommand : TabControlCommonAsyncCommand
    {
        private readonly PaymentViewModel _paymentCashbackViewModel;

        public StartPaymentCashbackCommand(PaymentViewModel paymentCashbackViewModel, ViewModel.HeaderBar.HeaderBarViewModel hedaerBarViewModel, JalreraLibApi jalreraLib) : base(hedaerBarViewModel, jalreraLib)
        {
            _paymentCashbackViewModel = paymentCashbackViewModel;
        }
    }
}
