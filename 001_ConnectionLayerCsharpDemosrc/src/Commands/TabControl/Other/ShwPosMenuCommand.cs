/*
 * Asks a started library to show the POS menu, setting the header bar status to running before the
 * synchronous call and to completed after it.
 */
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Other
{
    public class ShwPosMenuCommand : TabControlCommonCommand
    {
        public ShwPosMenuCommand(JalreraLibApi jalreraLib, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel) : base(headerBarViewModel, jalreraLib)
        {
        }

        public override void Execute(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = "POS_SHOW_MENU_RUNNING";
                JalreraLib.ShowPosMenu();
                HeaderBar.PosStatus = "POS_SHOW_MENU_COMPLETED";
                // The event is read after the call returns, so it reflects the menu request.
                HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
            }
        }
    }
}
