/*
 * Builds the window's whole object graph once, in the constructor: one library instance, one
 * header bar view model, and a view model for each of the ten tabs. Each view model is attached as
 * the DataContext of its named element. Nothing is rebuilt later, so these objects live as long as
 * the window.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.CardInteraction;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.DataAcquisition;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Dll;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Other;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Payment;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.PreAuthorization;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Refund;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.RetroactiveReversePayment;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.ReversePayment;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Totals;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Home
{
    /// <summary>
    /// The header bar over the tabs. One library instance and one header bar view model serve
    /// every tab, so each tab command reports its status in the same header bar.
    /// </summary>
    public partial class MainWindow : System.Windows.Window
    {
        public MainWindow()
        {
            // Must run first: it creates the named elements such as HeaderBar and Payment from the
            // XAML, and before it they are null, so the DataContext assignments below would throw.
            InitializeComponent();

            var jalreraLib = new JalreraLibApi();
            // Created before the tab view models because each of them takes it as a constructor
            // argument, after the same library instance.
            var headerBarViewModel = new HeaderBarViewModel(jalreraLib);

            HeaderBar.DataContext = headerBarViewModel;
            Payment.DataContext = new PaymentViewModel(jalreraLib, headerBarViewModel);
            PreAuthorization.DataContext = new PreAuthorizationViewModel(jalreraLib, headerBarViewModel);
            Refund.DataContext = new RefundViewModel(jalreraLib, headerBarViewModel);
            ReversePayment.DataContext = new ReversePaymentViewModel(jalreraLib, headerBarViewModel);
            RetroactiveReversePayment.DataContext = new RetroactiveReversePaymentViewModel(jalreraLib, headerBarViewModel);
            Totals.DataContext = new TotalsViewModel(jalreraLib, headerBarViewModel);
            Dll.DataContext = new DllViewModel(jalreraLib, headerBarViewModel);
            DataAcquisition.DataContext = new DataAcquisitionViewModel(jalreraLib, headerBarViewModel);
            CardInteraction.DataContext = new CardInteractionViewModel(jalreraLib, headerBarViewModel);
            Other.DataContext = new OtherViewModel(jalreraLib, headerBarViewModel);
        }
    }
}
