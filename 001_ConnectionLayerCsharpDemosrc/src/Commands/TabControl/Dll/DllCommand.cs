/*
 * Builds the bank host connection settings from the view and runs the library's Dll call with them
 * and the view's TID flags. It then shows the returned receipt and acquirer list. The header bar
 * status marks the call as running and, after a non-null result, completed.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Dll;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;
using System.Text;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Dll
{
    public class DllCommand : TabControlCommonAsyncCommand
    {

        private readonly DllViewModel _dllViewModel;

        public DllCommand(DllViewModel dllViewModel, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
        {
            _dllViewModel = dllViewModel;
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            if (JalreraLib.IsStartedUp() == 1)
            {
                // Null text fields from the view are sent as empty strings. Numeric fields pass
                // through unchanged, and any non-zero IgnoreConnectionParameters becomes true.
                BankHost bankHost = new BankHost
                {
                    hostConnectionType = _dllViewModel.HostConnectionType,
                    ipAddress = _dllViewModel.IpAddress ?? "",
                    tcpPort = _dllViewModel.TcpPort,
                    hostTransportProtocol = _dllViewModel.HostTransportProtocol,
                    gtId = _dllViewModel.Gtid ?? "",
                    gprsAPN = _dllViewModel.GprsApn ?? "",
                    gprsUserName = _dllViewModel.GprsUserName ?? "",
                    gprsPassword = _dllViewModel.GprsPassword ?? "",
                    tlsCertificateId = _dllViewModel.TlsCertificateId,
                    personalizationId = _dllViewModel.PersonalizationId ?? "",
                    gtIndex = _dllViewModel.GtIndex,
                    ignoreConnectionParameters = _dllViewModel.IgnoreConnectionParameters != 0
                };

                HeaderBar.PosStatus = "POS_DLL_RUNNING";
                DllResult dllResult = await JalreraLib.Dll(bankHost, _dllViewModel.TidFlags);

                if (dllResult != null)
                {
                    HeaderBar.PosStatus = "POS_DLL_COMPLETED";
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    var receipt = new StringBuilder();

                    // Only the first numReceiptRows rows are used: 10 rows with a count of 4 give
                    // four lines, and a count of zero or less gives an empty receipt. Receipt and
                    // rows are read without null checks, so a non-null result must carry both.
                    foreach (var receiptLine in dllResult.responseBase.receipt.rows!.Take(dllResult.responseBase.receipt.numReceiptRows))
                    {
                        receipt.Append(receiptLine.text);
                        receipt.Append("\r\n");
                    }

                    _dllViewModel.Receipt = receipt.ToString();
                    _dllViewModel.AcquirerList = dllResult.acquirerList;
                }
            }
        }
    }
}
