/*
 * Reboots the device through a started library, setting the header bar status to running before
 * the synchronous call and to completed after it.
 */
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Other
{
    public class RebootCommand : TabControlCommonCommand
    {
        public RebootCommand(JalreraLibApi jalreraLib, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel) : base(headerBarViewModel, jalreraLib)
        {
        }

        public override void Execute(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = "POS_REBOOT_RUNNING";
                JalreraLib.Reboot();
                // Completed means only that Reboot returned. The event read next shows what the
                // library reports.
                HeaderBar.PosStatus = "POS_REBOOT_COMPLETED";
                HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
            }
        }
    }
}
