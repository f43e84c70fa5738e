/*
 * Starts the POS adapter when the library reports it is not yet started, then copies the library's
 * event and status into the header bar.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.HeaderBar
{
    public class HeaderBarStartCommands : AsyncCommandBase
    {
        private readonly JalreraLibApi _jalreraLib;
        private readonly HeaderBarViewModel _headerBarViewModel;

        public HeaderBarStartCommands(HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
        {
            _jalreraLib = jalreraLib;
            _headerBarViewModel = headerBarViewModel;
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            // The test here is for exactly 0, unlike the other commands' test for 1. Any non-zero
            // value, not only 1, is reported as POS_ALREADY_STARTED, and Startup is not called.
            if (_jalreraLib.IsStartedUp() == 0)
            {
                // Interim event while Startup is awaited, replaced by the library's event in both
                // outcomes.
                _headerBarViewModel.PosAdapterEvent = "POS_STARTING";
                if (await _jalreraLib.Startup())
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
                _headerBarViewModel.PosAdapterEvent = "POS_ALREADY_STARTED";
                _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();
            }
        }
    }
}
