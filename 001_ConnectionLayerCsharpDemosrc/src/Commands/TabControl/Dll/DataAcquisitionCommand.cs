/*
 * Sends a data acquisition request, built from the view's action value, timeout and two flags, to
 * the started library. It then copies the result, format code and data back to the view. The
 * header bar shows running before the awaited call and completed after a non-null result.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.DataAcquisition;
using Connection.Layer.Csharp.Lib;
using Connection.Layer.Csharp.Lib.src.Model;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Dll
{
    public class DataAcquisitionCommand : TabControlCommonAsyncCommand
    {
        private readonly DataAcquisitionViewModel _dataAcquisitionViewModel;

        public DataAcquisitionCommand(DataAcquisitionViewModel dataAcquisitionViewModel, ViewModel.HeaderBar.HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
        {
            _dataAcquisitionViewModel = dataAcquisitionViewModel;
        }

        public override async Task ExecuteAsync(object? parameter)
        {
            // Nothing happens unless IsStartedUp returns exactly 1, and the header is not updated
            // in that case.
            if (JalreraLib.IsStartedUp() == 1)
            {
                // CustomerCancel and ShowOnDisplay are numbers in the view, and any non-zero value
                // turns the request flag on.
                DataAcquisitionRequest dataAcquisition = new DataAcquisitionRequest
                {
                    actionValue = _dataAcquisitionViewModel.ActionValue,
                    timeout = _dataAcquisitionViewModel.Timeout,
                    customerCancel = _dataAcquisitionViewModel.CustomerCancel != 0,
                    showOnDisplay = _dataAcquisitionViewModel.ShowOnDisplay != 0
                };

                HeaderBar.PosStatus = "POS_DATA_ACQUISITION_RUNNING";
                DataAcquisitionResult dataAcquisitionResult = await JalreraLib.DataAcquisition(dataAcquisition);

                // With a null result the status stays at POS_DATA_ACQUISITION_RUNNING and the view
                // keeps its old values.
                if(dataAcquisitionResult != null)
                {
                    HeaderBar.PosStatus = "POS_DATA_ACQUISITION_COMPLETED";
                    HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();

                    _dataAcquisitionViewModel.Result = dataAcquisitionResult.result;
                    // The action value the terminal answered, beside the result code.
                    _dataAcquisitionViewModel.ActionValueResult = dataAcquisitionResult.actionValue;
                    _dataAcquisitionViewModel.FormatCode = dataAcquisitionResult.formatCode;
                    _dataAcquisitionViewModel.Data = dataAcquisitionResult.data;
                }
            }
        }
    }
}
