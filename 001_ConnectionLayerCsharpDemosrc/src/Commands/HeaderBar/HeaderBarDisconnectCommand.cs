/*
 * Disconnects a started POS adapter and refreshes the header bar's event and status from the
 * library. Both branches of the awaited result set the same fields, so success and failure differ
 * only in what the library reports.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.HeaderBar
{
    public class HeaderBarDisconnectCommand : AsyncCommandBase
    {
        private readonly JalreraLibApi _jalreraLib;
        private readonly HeaderBarViewModel _headerBarViewModel;
        
        public HeaderBarDisconnectCommand(HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
        {
            _jalreraLib = jalreraLib;
            _headerBarViewModel = headerBarViewModel;
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            // Only exactly 1 counts as started. Otherwise the header shows POS_NOT_STARTED and no
            // disconnect is attempted.
            if (_jalreraLib.IsStartedUp() == 1)
            {
                // Interim event, overwritten by the library's event after Disconnect returns.
                _headerBarViewModel.PosAdapterEvent = "POS_DISCONNECTING";
                if (await _jalreraLib.Disconnect())
                {
                    _headerBarViewModel.PosAdapterEvent = _jalreraLib.GetPosEvent();
                    _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();
                }
                else
                {
                    _headerBarViewModel.PosAdapterEvent = _jalreraLib.GetPosEvent();
                    _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();
                }
            }
            else
            {
                _headerBarViewModel.PosAdapterEvent = "POS_NOT_STARTED";
                _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();
            }
        }
    }
}
