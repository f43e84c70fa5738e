/*
 * Shuts down a started POS adapter synchronously, then copies the library's event and status into
 * the header bar.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.HeaderBar
{
    public class HeaderBarShutdownCommand : CommandBase
    {
        private readonly JalreraLibApi _jalreraLib;
        private readonly HeaderBarViewModel _headerBarViewModel;

        public HeaderBarShutdownCommand(HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
        {
            _jalreraLib = jalreraLib;
            _headerBarViewModel = headerBarViewModel;
        }

        public override void Execute(object? parameter)
        {
            // Only exactly 1 allows shutdown. With any other value the library is only asked for
            // its status.
            if (_jalreraLib.IsStartedUp() == 1)
            {
                _jalreraLib.Shutdown();
                // Read after Shutdown returns, so the header shows the state it left behind.
                _headerBarViewModel.PosAdapterEvent = _jalreraLib.GetPosEvent();
                _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();
            }
            else
            {
                _headerBarViewModel.PosAdapterEvent = "POS_NOT_STARTED";
                _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();
            }
        }
    }
}
