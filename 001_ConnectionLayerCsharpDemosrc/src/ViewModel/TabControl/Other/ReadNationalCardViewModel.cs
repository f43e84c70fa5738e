/*
 * Backs the national card read view. It holds the card type choices and selection, the wait
 * timeout, and the fields of the last read, and it exposes the command that performs the read. The
 * result fields have no fields of their own: each property reads and writes one shared
 * ReadNationalCardResult. ReadNationalCardCommand fills that object through these setters, so the
 * view is notified as it is written. The command takes this view model and reads the selection and
 * timeout only when it runs, so changes made in the view before execution are picked up.
 */
using System.Collections.ObjectModel;
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.Dll;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Other;

public class ReadNationalCardViewModel : ViewModelBase
{
    /// <summary>
    /// Fixed list of the three card types the read can request.
    /// </summary>
    private ObservableCollection<ComboBoxItem> _cardTypeCollection;

    /// <summary>
    /// Nullable; the command sends index 0 when it is null.
    /// </summary>
    private ComboBoxItem? _cardTypeSelected;

    /// <summary>
    /// Backing store for every result property. It is created empty, so before the first read the
    /// getters return 0 for CardType and null for the strings.
    /// </summary>
    private ReadNationalCardResult _readNationalCardResult;

    /// <summary>
    /// Sent unchanged to the library's ReadNationalCard call; its unit is not defined here.
    /// </summary>
    private int _waitCardTimeoutRequest = 100000;

    //the constructor here setup all the command that should be linked to the single View
    public ReadNationalCardViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
    {
        _readNationalCardResult = new ReadNationalCardResult();

        // The Index values, not the positions or names, are what the command sends as the card
        // type. Renumbering an entry changes what the card reader is asked for.
        _cardTypeCollection = new ObservableCollection<ComboBoxItem>()
        {
            new ComboBoxItem() { Index = 0, Name = "CNS normal" },
            new ComboBoxItem() { Index = 1, Name = "CNS extended" },
            new ComboBoxItem() { Index = 2, Name = "CIE" },
        };

        // Preselecting the first entry means a read without user input requests index 0, "CNS
        // normal".
        _cardTypeSelected = _cardTypeCollection.FirstOrDefault();

        // The command is created last, after the list and selection exist. It receives this
        // instance so it can read the inputs and write the results back.
        ExecuteCommand = new ReadNationalCardCommand(this, headerBarViewModel, jalreraLib);
    }

    public int WaitCardTimeoutRequest
    {
        get => _waitCardTimeoutRequest;
        set
        {
            // The equality guard stops a binding that writes back the same value from raising a
            // needless notification.
            if (_waitCardTimeoutRequest != value)
            {
                _waitCardTimeoutRequest = value;
                OnPropertyChanged(nameof(WaitCardTimeoutRequest));
            }
        }
    }

    /// <summary>
    /// Exposed as IEnumerable, so callers can enumerate the options but cannot add or remove them
    /// through this property.
    /// </summary>
    public IEnumerable<ComboBoxItem> CardTypeCollection => _cardTypeCollection;

    public ComboBoxItem? CardTypeSelected
    {
        get => _cardTypeSelected;
        set
        {
            // Reselecting the same item raises no notification.
            if (_cardTypeSelected != value)
            {
                _cardTypeSelected = value;
                OnPropertyChanged(nameof(CardTypeSelected));
            }
        }
    }

    /// <summary>
    /// The setter writes straight into the shared result object, so the getter and the backing
    /// store cannot disagree.
    /// </summary>
    public int CardType
    {
        get => _readNationalCardResult.CardType;
        set
        {
            if (_readNationalCardResult.CardType != value)
            {
                _readNationalCardResult.CardType = value;
                OnPropertyChanged(nameof(CardType));
            }
        }
    }

    /// <summary>
    /// String comparison is by value, so assigning equal text, or null over null, raises nothing.
    /// </summary>
    public string FiscalCode
    {
        get => _readNationalCardResult.FiscalCode;
        set
        {
            if (_readNationalCardResult.FiscalCode != value)
            {
                _readNationalCardResult.FiscalCode = value;
                OnPropertyChanged(nameof(FiscalCode));
            }
        }
    }

    public string CardIdNumber
    {
        get => _readNationalCardResult.CardIdNumber;
        set
        {
            if (_readNationalCardResult.CardIdNumber != value)
            {
                _readNationalCardResult.CardIdNumber = value;
                OnPropertyChanged(nameof(CardIdNumber));
            }
        }
    }

    public string ExpirationDate
    {
        get => _readNationalCardResult.ExpirationDate;
        set
        {
            if (_readNationalCardResult.ExpirationDate != value)
            {
                _readNationalCardResult.ExpirationDate = value;
                OnPropertyChanged(nameof(ExpirationDate));
            }
        }
    }

    public string FamilyName
    {
        get => _readNationalCardResult.FamilyName;
        set
        {
            if (_readNationalCardResult.FamilyName != value)
            {
                _readNationalCardResult.FamilyName = value;
                OnPropertyChanged(nameof(FamilyName));
            }
        }
    }

    public string GivenName
    {
        get => _readNationalCardResult.GivenName;
        set
        {
            if (_readNationalCardResult.GivenName != value)
            {
                _readNationalCardResult.GivenName = value;
                OnPropertyChanged(nameof(GivenName));
            }
        }
    }

    public string IssueDate
    {
        get => _readNationalCardResult.IssueDate;
        set
        {
            if (_readNationalCardResult.IssueDate != value)
            {
                _readNationalCardResult.IssueDate = value;
                OnPropertyChanged(nameof(IssueDate));
            }
        }
    }

    public string Gender
    {
        get => _readNationalCardResult.Gender;
        set
        {
            if (_readNationalCardResult.Gender != value)
            {
                _readNationalCardResult.Gender = value;
                OnPropertyChanged(nameof(Gender));
            }
        }
    }

    public string BirthDate
    {
        get => _readNationalCardResult.BirthDate;
        set
        {
            if (_readNationalCardResult.BirthDate != value)
            {
                _readNationalCardResult.BirthDate = value;
                OnPropertyChanged(nameof(BirthDate));
            }
        }
    }

    public string BirthCity
    {
        get => _readNationalCardResult.BirthCity;
        set
        {
            if (_readNationalCardResult.BirthCity != value)
            {
                _readNationalCardResult.BirthCity = value;
                OnPropertyChanged(nameof(BirthCity));
            }
        }
    }

    public string BirthProvince
    {
        get => _readNationalCardResult.BirthProvince;
        set
        {
            if (_readNationalCardResult.BirthProvince != value)
            {
                _readNationalCardResult.BirthProvince = value;
                OnPropertyChanged(nameof(BirthProvince));
            }
        }
    }

    public string CityOfResidence
    {
        get => _readNationalCardResult.CityOfResidence;
        set
        {
            if (_readNationalCardResult.CityOfResidence != value)
            {
                _readNationalCardResult.CityOfResidence = value;
                OnPropertyChanged(nameof(CityOfResidence));
            }
        }
    }

    public string ProvinceOfResidence
    {
        get => _readNationalCardResult.ProvinceOfResidence;
        set
        {
            if (_readNationalCardResult.ProvinceOfResidence != value)
            {
                _readNationalCardResult.ProvinceOfResidence = value;
                OnPropertyChanged(nameof(ProvinceOfResidence));
            }
        }
    }

    /// <summary>
    /// Set once in the constructor and never replaced, so a binding made at load time stays valid.
    /// </summary>
    public ICommand ExecuteCommand { get; }
}
