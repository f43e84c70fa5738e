/*
 * Edits the bank host connection settings, receipt and acquirer list of a PosDll created with
 * preset host values, and exposes one command that works on them. Almost every property maps onto
 * _posDll.BankHost or onto PosDll itself. TidFlags alone lives in a field of this view model, so
 * it is not carried by the PosDll object. As in the other tab view models, setters write through
 * to the model and raise a notification only when the value actually changes.
 */
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Dll;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Dll
{
    public class DllViewModel : ViewModelBase
    {
        /// <summary>
        /// Built once in the constructor with a populated BankHost. Every host getter dereferences
        /// both _posDll and its BankHost without a null check, so BankHost must not be replaced by
        /// null.
        /// </summary>
        private PosDll _posDll;
        /// <summary>
        /// Kept outside _posDll, so anything that needs this value must read it from the view
        /// model, not from the model.
        /// </summary>
        private string _tidFlags = "4000";

        /// <summary>
        /// The command is created before _posDll is assigned, so its constructor must not read
        /// these properties.
        /// </summary>
        public DllViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            Dll = new DllCommand(this, headerBarViewModel, jalreraLib);

            // Default with used terminal and bank values
            _posDll = new PosDll
            {
                BankHost = new BankHost
                {
                    HostConnectionType = 1,
                    IpAddress = "203.0.113.10",
                    TcpPort = 46409,
                    HostTransportProtocol = 0,
                    Gtid = "88105",
                    TlsCertificateId = 17154,
                    GtIndex = 1
                }
            };
        }

        /// <summary>
        /// Settings not given in the constructor's initializer, such as GprsApn, PersonalizationId
        /// and IgnoreConnectionParameters, start at whatever BankHost itself gives them.
        /// </summary>
        public int HostConnectionType
        {
            get { return _posDll.BankHost.HostConnectionType; }
            set
            {
                if (_posDll.BankHost.HostConnectionType != value)
                {
                    _posDll.BankHost.HostConnectionType = value;
                    OnPropertyChanged(nameof(HostConnectionType));
                }
            }
        }

        public string IpAddress
        {
            get { return _posDll.BankHost.IpAddress; }
            set
            {
                // Strings are compared by value, so entering the same address again raises no
                // notification. No format check is made, so any text reaches the model.
                if (_posDll.BankHost.IpAddress != value)
                {
                    _posDll.BankHost.IpAddress = value;
                    OnPropertyChanged(nameof(IpAddress));
                }
            }
        }

        /// <summary>
        /// No range check is made; a value outside the TCP port range of 0 to 65535 is stored as
        /// given.
        /// </summary>
        public int TcpPort
        {
            get { return _posDll.BankHost.TcpPort; }
            set
            {
                if (_posDll.BankHost.TcpPort != value)
                {
                    _posDll.BankHost.TcpPort = value;
                    OnPropertyChanged(nameof(TcpPort));
                }
            }
        }

        public int HostTransportProtocol
        {
            get { return _posDll.BankHost.HostTransportProtocol; }
            set
            {
                if (_posDll.BankHost.HostTransportProtocol != value)
                {
                    _posDll.BankHost.HostTransportProtocol = value;
                    OnPropertyChanged(nameof(HostTransportProtocol));
                }
            }
        }

        public string Gtid
        {
            get { return _posDll.BankHost.Gtid; }
            set
            {
                if (_posDll.BankHost.Gtid != value)
                {
                    _posDll.BankHost.Gtid = value;
                    OnPropertyChanged(nameof(Gtid));
                }
            }
        }

        public string GprsApn
        {
            get { return _posDll.BankHost.GprsApn; }
            set
            {
                if (_posDll.BankHost.GprsApn != value)
                {
                    _posDll.BankHost.GprsApn = value;
                    OnPropertyChanged(nameof(GprsApn));
                }
            }
        }

        public string GprsUserName
        {
            get { return _posDll.BankHost.GprsUserName; }
            set
            {
                if (_posDll.BankHost.GprsUserName != value)
                {
                    _posDll.BankHost.GprsUserName = value;
                    OnPropertyChanged(nameof(GprsUserName));
                }
            }
        }

        public string GprsPassword
        {
            get { return _posDll.BankHost.GprsPassword; }
            set
            {
                if (_posDll.BankHost.GprsPassword != value)
                {
                    _posDll.BankHost.GprsPassword = value;
                    OnPropertyChanged(nameof(GprsPassword));
                }
            }
        }

        public int TlsCertificateId
        {
            get { return _posDll.BankHost.TlsCertificateId; }
            set
            {
                if (_posDll.BankHost.TlsCertificateId != value)
                {
                    _posDll.BankHost.TlsCertificateId = value;
                    OnPropertyChanged(nameof(TlsCertificateId));
                }
            }
        }

        public string PersonalizationId
        {
            get { return _posDll.BankHost.PersonalizationId; }
            set
            {
                if (_posDll.BankHost.PersonalizationId != value)
                {
                    _posDll.BankHost.PersonalizationId = value;
                    OnPropertyChanged(nameof(PersonalizationId));
                }
            }
        }

        public int GtIndex
        {
            get { return _posDll.BankHost.GtIndex; }
            set
            {
                if (_posDll.BankHost.GtIndex != value)
                {
                    _posDll.BankHost.GtIndex = value;
                    OnPropertyChanged(nameof(GtIndex));
                }
            }
        }

        /// <summary>
        /// Stored as an int like the other host options; any value is accepted, with no check
        /// against a fixed set.
        /// </summary>
        public int IgnoreConnectionParameters
        {
            get { return _posDll.BankHost.IgnoreConnectionParameters; }
            set
            {
                if (_posDll.BankHost.IgnoreConnectionParameters != value)
                {
                    _posDll.BankHost.IgnoreConnectionParameters = value;
                    OnPropertyChanged(nameof(IgnoreConnectionParameters));
                }
            }
        }

        /// <summary>
        /// Same change-check pattern as the other properties, but backed by _tidFlags. Its default
        /// therefore comes from that field, not from BankHost.
        /// </summary>
        public string TidFlags
        {
            get { return _tidFlags; }
            set
            {
                if (_tidFlags != value)
                {
                    _tidFlags = value;
                    OnPropertyChanged(nameof(TidFlags));
                }
            }
        }

        /// <summary>
        /// Receipt and AcquirerList sit on PosDll rather than on BankHost. Their public setters let
        /// results written through them refresh the view.
        /// </summary>
        public string Receipt
        {
            get { return _posDll.Receipt; }
            set
            {
                if (_posDll.Receipt != value)
                {
                    _posDll.Receipt = value;
                    OnPropertyChanged(nameof(Receipt));
                }
            }
        }

        public string AcquirerList
        {
            get { return _posDll.AcquirerList; }
            set
            {
                if (_posDll.AcquirerList != value)
                {
                    _posDll.AcquirerList = value;
                    OnPropertyChanged(nameof(AcquirerList));
                }
            }
        }

        /// <summary>
        /// Get-only and assigned once in the constructor, so the binding to it never changes.
        /// </summary>
        public ICommand Dll { get; }
    }
}
