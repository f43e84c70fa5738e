/*
 * Fetches the last transaction from a started library and renders its receipt rows into the
 * other-operations view, one CRLF-terminated line each.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Other;
using Connection.Layer.Csharp.Lib;
using System.Text;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Other
{
    public class GetLastTransactionCommand : TabControlCommonCommand
    {

        /// <summary>
        /// View whose Receipt receives the rendered text. It is replaced on every run, even with an
        /// empty string.
        /// </summary>
        private OtherViewModel _otherViewModel;
       
        public GetLastTransactionCommand(OtherViewModel otherViewModel, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
        {
            _otherViewModel = otherViewModel;
        }

        public override void Execute(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                HeaderBar.PosStatus = "POS_LAST_TRANSACTION_RUNNING";
                var lastTransaction = JalreraLib.GetLastTransaction();
                HeaderBar.PosStatus = "POS_LAST_TRANSACTION_COMPLETED";
                HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                // The Take count below is read only when rows is non-null, so lastTransaction and
                // receipt are set at that point. With numReceiptRows 3, the text is three lines,
                // each ending in CRLF.
                var receipt = new StringBuilder();

                // No result, receipt or rows gives an empty receipt.
                foreach (var receiptLine in lastTransaction?.receipt?.rows?.Take(lastTransaction.receipt.numReceiptRows) ?? Enumerable.Empty<Lib.src.Model.ReceiptRow>())
                {
                    receipt.Append(receiptLine.text);
                    receipt.Append("\r\n");
                }

                _otherViewModel.Receipt = receipt.ToString();
            }
        }
    }
}
