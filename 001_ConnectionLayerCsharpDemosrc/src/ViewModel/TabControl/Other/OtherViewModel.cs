/*
 * Holds the commands for the miscellaneous terminal operations and the receipt text they can fill.
 * Only GetLastTransaction is handed this view model, so it is the one command here able to write
 * Receipt; the other four get just the library object and the header bar.
 */
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Other;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;
using System.Windows;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Other
{
    public class OtherViewModel : ViewModelBase
    {
        /// <summary>
        /// Backing store for Receipt; it stays null until something assigns it.
        /// </summary>
        private string? _receipt;

        public OtherViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            Reboot = new RebootCommand(jalreraLib,  headerBarViewModel);
            ShowPosMenu = new ShwPosMenuCommand(jalreraLib,headerBarViewModel);
            CloseSession = new CloseSessionCommand(jalreraLib,headerBarViewModel);
            CancelTransaction = new CancelTransactionCommand(jalreraLib, headerBarViewModel);
            GetLastTransaction = new GetLastTransactionCommand(this, headerBarViewModel, jalreraLib);
        }

        public string? Receipt
        {
            get => _receipt;
            set
            {
                if (_receipt != value)
                {
                    _receipt = value;
                    // Notifies only on a real change, so assigning the same receipt text again
                    // does not refresh bindings.
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        public ICommand? Reboot { get; }
        public ICommand? ShowPosMenu { get; }
        public ICommand? CloseSession { get; }
        public ICommand? CancelTransaction { get; }
        public ICommand? GetLastTransaction { get; }
    }
}
