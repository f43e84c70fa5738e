/*
 * Closes the session on a started library and shows completed or error in the header bar,
 * according to the awaited result.
 */
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Other
{
    public class CloseSessionCommand : TabControlCommonAsyncCommand
    {
        public CloseSessionCommand(JalreraLibApi jalreraLib, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel) : base(headerBarViewModel, jalreraLib)
        {
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = "POS_CLOSE_SESSION_RUNNING";
                if (await JalreraLib.CloseSession())
                    HeaderBar.PosStatus = "POS_CLOSE_SESSION_COMPLETED";
                else
                    HeaderBar.PosStatus = "POS_CLOSE_SESSION_ERROR";
                // The event is refreshed in both cases, so an error status comes with the
                // library's event.
                HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
            }
        }
    }
}
