/*
 * Holds the request parameters and result fields of a data acquisition as bindable properties over
 * one PosDataAcquisition created in the constructor. Request values go to DataAcquisitionRequest
 * and result values to DataAcquisitionResponse. The command, built with this view model, the
 * header bar view model and the library API, works through these properties. As in the card
 * interaction view model, setters write through to the model and notify only when the stored value
 * changes.
 */
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Dll;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.DataAcquisition
{
    public class DataAcquisitionViewModel : ViewModelBase
    {
        /// <summary>
        /// The sole model instance; every getter and setter dereferences it without a null check.
        /// </summary>
        private PosDataAcquisition _posDataAcquisition;

        /// <summary>
        /// The command is created before _posDataAcquisition is assigned, so its constructor must
        /// not read these properties.
        /// </summary>
        public DataAcquisitionViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            DataAcquisition = new DataAcquisitionCommand(this, headerBarViewModel, jalreraLib);
            _posDataAcquisition = new PosDataAcquisition();
        }

        /// <summary>
        /// This is the request's ActionValue. The response carries its own ActionValue, which is
        /// exposed separately as ActionValueResult so both can be bound side by side.
        /// </summary>
        public int ActionValue
        {
            get { return _posDataAcquisition.DataAcquisitionRequest.ActionValue; }
            set
            {
                // Skips both the write and the notification when the values are equal; setting
                // Timeout to 30 when it already holds 30 changes nothing.
                if (_posDataAcquisition.DataAcquisitionRequest.ActionValue != value)
                {
                    _posDataAcquisition.DataAcquisitionRequest.ActionValue = value;
                    OnPropertyChanged(nameof(ActionValue));
                }
            }
        }

        public int Timeout
        {
            get { return _posDataAcquisition.DataAcquisitionRequest.Timeout; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionRequest.Timeout != value)
                {
                    _posDataAcquisition.DataAcquisitionRequest.Timeout = value;
                    OnPropertyChanged(nameof(Timeout));
                }
            }
        }

        public int CustomerCancel
        {
            get { return _posDataAcquisition.DataAcquisitionRequest.CustomerCancel; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionRequest.CustomerCancel != value)
                {
                    _posDataAcquisition.DataAcquisitionRequest.CustomerCancel = value;
                    OnPropertyChanged(nameof(CustomerCancel));
                }
            }
        }

        public int ShowOnDisplay
        {
            get { return _posDataAcquisition.DataAcquisitionRequest.ShowOnDisplay; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionRequest.ShowOnDisplay != value)
                {
                    _posDataAcquisition.DataAcquisitionRequest.ShowOnDisplay = value;
                    OnPropertyChanged(nameof(ShowOnDisplay));
                }
            }
        }

        /// <summary>
        /// Response fields have public setters so results written through them refresh the view. No
        /// range or validation is applied to any int here.
        /// </summary>
        public int Result
        {
            get { return _posDataAcquisition.DataAcquisitionResponse.Result; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionResponse.Result != value)
                {
                    _posDataAcquisition.DataAcquisitionResponse.Result = value;
                    OnPropertyChanged(nameof(Result));
                }
            }
        }

        public int ActionValueResult
        {
            get { return _posDataAcquisition.DataAcquisitionResponse.ActionValue; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionResponse.ActionValue != value)
                {
                    _posDataAcquisition.DataAcquisitionResponse.ActionValue = value;
                    // Notifies with the view-model name ActionValueResult rather than the model
                    // field name, because bindings follow the view-model property.
                    OnPropertyChanged(nameof(ActionValueResult));
                }
            }
        }

        public int FormatCode
        {
            get { return _posDataAcquisition.DataAcquisitionResponse.FormatCode; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionResponse.FormatCode != value)
                {
                    _posDataAcquisition.DataAcquisitionResponse.FormatCode = value;
                    OnPropertyChanged(nameof(FormatCode));
                }
            }
        }

        public string Data
        {
            get { return _posDataAcquisition.DataAcquisitionResponse.Data; }
            set
            {
                if (_posDataAcquisition.DataAcquisitionResponse.Data != value)
                {
                    _posDataAcquisition.DataAcquisitionResponse.Data = value;
                    OnPropertyChanged(nameof(Data));
                }
            }
        }

        /// <summary>
        /// Get-only and assigned once in the constructor.
        /// </summary>
        public ICommand DataAcquisition { get; }
    }
}
