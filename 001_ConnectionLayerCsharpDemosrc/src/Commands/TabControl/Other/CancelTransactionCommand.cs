/*
 * Asks a started library to cancel the current transaction and updates the header bar status
 * around the call.
 */
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Other
{
    public class CancelTransactionCommand : TabControlCommonCommand
    {
        public CancelTransactionCommand(JalreraLibApi jalreraLib, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel) : base(headerBarViewModel, jalreraLib)
        {
        }

        public override void Execute(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = "POS_CANCEL_TRANSACTION_RUNNING";
                JalreraLib.CancelTransaction();
                // Set as soon as the synchronous call returns. The event read next shows the
                // library's own view of the outcome.
                HeaderBar.PosStatus = "POS_CANCEL_TRANSACTION_COMPLETED";
                HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
            }
        }
    }
}
