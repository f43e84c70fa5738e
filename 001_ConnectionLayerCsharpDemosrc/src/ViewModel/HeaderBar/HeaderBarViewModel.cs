/*
 * Exposes header bar state to its view as change-notifying properties and builds the four header
 * bar commands, each receiving this view model and the shared library. DeviceIdentifier is the one
 * property without a field of its own: it reads and writes the ConnectRequest held here. Every
 * setter compares with the stored value first and raises PropertyChanged only on a real change.
 */
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Commands.HeaderBar;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar
{
    /// <summary>
    /// View model for the header bar: the device to connect, the adapter's event and status, the
    /// connected terminal's identity, and the start, connect, disconnect and shutdown commands. The
    /// tab commands write their running and completed statuses here too.
    /// </summary>
    public class HeaderBarViewModel : ViewModelBase
    {
        /// <summary>
        /// Created in the constructor and never replaced; DeviceIdentifier goes straight to its
        /// field.
        /// </summary>
        private ConnectRequest _connectRequest;
        private string? _posAdapterEvent;
        private string? _posStatus;
        private string? _terminalId;
        private string? _posId;
        private string? _softwareRelease;
        private string? _productCode;
        private string? _productRelease;
        private string? _matricola;

        public HeaderBarViewModel(JalreraLibApi jalreraLib)
        {
            Start = new HeaderBarStartCommands(this, jalreraLib);
            Connect = new HeaderBarConnectCommand(this, jalreraLib);
            Disconnect = new HeaderBarDisconnectCommand(this, jalreraLib);
            Shutdown = new HeaderBarShutdownCommand(this, jalreraLib);
            // Assigned after the four commands are built, so a command constructor that read
            // DeviceIdentifier would meet a null request here.
            _connectRequest = new ConnectRequest();
        }

        /// <summary>
        /// Passed to Connect: 1 is the terminal over the gateway's configured link, 0 the stub.
        /// </summary>
        public int DeviceIdentifier
        {
            get => _connectRequest.DeviceIdentifier;
            set
            {
                // Skips both the write and the event when nothing changes. With DeviceIdentifier
                // already 1, setting 1 raises nothing, while setting 0 updates the request and
                // notifies the view.
                if (_connectRequest.DeviceIdentifier != value)
                {
                    _connectRequest.DeviceIdentifier = value;
                    OnPropertyChanged(nameof(DeviceIdentifier));
                }
            }
        }

        public string? PosAdapterEvent
        {
            get => _posAdapterEvent;
            set
            {
                // String != compares text, so an equal string built elsewhere raises no event, but
                // null to "" counts as a change.
                if (_posAdapterEvent != value)
                {
                    _posAdapterEvent = value;
                    OnPropertyChanged(nameof(PosAdapterEvent));
                }
            }
        }

        public string? PosStatus
        {
            get => _posStatus;
            set
            {
                if (_posStatus != value)
                {
                    _posStatus = value;
                    OnPropertyChanged(nameof(PosStatus));
                }
            }
        }

        public string? TerminalId
        {
            get => _terminalId;
            set
            {
                if (_terminalId != value)
                {
                    _terminalId = value;
                    OnPropertyChanged(nameof(TerminalId));
                }
            }
        }

        public string? PosId
        {
            get => _posId;
            set
            {
                if (_posId != value)
                {
                    _posId = value;
                    OnPropertyChanged(nameof(PosId));
                }
            }
        }

        public string? SoftwareRelease
        {
            get => _softwareRelease;
            set
            {
                if (_softwareRelease != value)
                {
                    _softwareRelease = value;
                    OnPropertyChanged(nameof(SoftwareRelease));
                }
            }
        }

        public string? ProductCode
        {
            get => _productCode;
            set
            {
                if (_productCode != value)
                {
                    _productCode = value;
                    OnPropertyChanged(nameof(ProductCode));
                }
            }
        }

        public string? ProductRelease
        {
            get => _productRelease;
            set
            {
                if (_productRelease != value)
                {
                    _productRelease = value;
                    OnPropertyChanged(nameof(ProductRelease));
                }
            }
        }

        public string? Matricola
        {
            get => _matricola;
            set
            {
                if (_matricola != value)
                {
                    _matricola = value;
                    OnPropertyChanged(nameof(Matricola));
                }
            }
        }

        /// <summary>
        /// Get-only and set once in the constructor, so bindings see the same command objects for
        /// the window's life.
        /// </summary>
        public ICommand Start { get; }
        public ICommand Connect { get; }
        public ICommand Disconnect { get; }
        public ICommand Shutdown { get; }
    }
}
