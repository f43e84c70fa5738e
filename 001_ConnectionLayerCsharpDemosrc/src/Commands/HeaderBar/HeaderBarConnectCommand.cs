/*
 * Connects the started POS adapter to the device named in the header bar and copies the resulting
 * event, status, terminal and POS identifiers and device info into the header bar view model. On
 * every path the view model ends with the library's current event and status.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.HeaderBar
{
    public class HeaderBarConnectCommand : AsyncCommandBase
    {
        private readonly JalreraLibApi _jalreraLib;
        private readonly HeaderBarViewModel _headerBarViewModel;

        public HeaderBarConnectCommand(HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib)
        {
            _jalreraLib = jalreraLib;
            _headerBarViewModel = headerBarViewModel;
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            // Only a value of exactly 1 counts as started. Any other value reports POS_NOT_STARTED
            // without trying to connect.
            if (_jalreraLib.IsStartedUp() == 1)
            {
                // Shown while the awaited Connect runs, then replaced by the library's own event
                // once it returns.
                _headerBarViewModel.PosAdapterEvent = "POS_CONNECTING";
                if (await _jalreraLib.Connect(_headerBarViewModel.DeviceIdentifier))
                {
                    _headerBarViewModel.PosAdapterEvent = _jalreraLib.GetPosEvent();
                    _headerBarViewModel.PosStatus = _jalreraLib.GetPosStatus();

                    _headerBarViewModel.TerminalId = _jalreraLib.GetPosTerminalId();
                    _headerBarViewModel.PosId = _jalreraLib.GetPosId();

                    // Identifiers and device info are read only after a successful connect. On
                    // failure the earlier values stay in the view model.
                    var posInfo = _jalreraLib.GetPosInfo();
                    _headerBarViewModel.SoftwareRelease = posInfo.softwareRelease;
                    _headerBarViewModel.ProductCode = posInfo.productCode;
                    _headerBarViewModel.ProductRelease = posInfo.productRelease;
                    _headerBarViewModel.Matricola = posInfo.matricola;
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
