/*
 * Holds the request and response of one card interaction as bindable properties, and exposes two
 * commands that act on them. Each property reads from and writes to the single PosInteraction
 * created in the constructor. Request fields live under InteractionRequest and result fields under
 * InteractionResponse, so the view, the commands and the model all share one copy of the data.
 * Both commands receive this view model, the header bar view model and the library API. They can
 * therefore read the values the user entered and write results back through the response setters,
 * which raise change notifications for the view.
 */
using System.Windows.Input;
using Connection.Layer.Csharp.Demo.src.Model;
using Connection.Layer.Csharp.Demo.src.Commands.TabControl.CardInteraction;
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.CardInteraction
{
    /// <summary>
    /// Derives from ViewModelBase, whose OnPropertyChanged the setters below call with the
    /// property's own name so that bindings refresh.
    /// </summary>
    public class CardInteractionViewModel : ViewModelBase
    {
        /// <summary>
        /// Owns the request and response being edited. It is assigned only in the constructor
        /// within this class, and every property dereferences it without a null check.
        /// </summary>
        private PosInteraction _posInteraction;

        /// <summary>
        /// Both commands are built before _posInteraction is assigned, so their constructors must
        /// not read any of the properties below, or they would dereference a null model.
        /// </summary>
        public CardInteractionViewModel(JalreraLibApi jalreraLib, HeaderBarViewModel headerBarViewModel)
        {
            CardInteraction = new CardInteractionCommand(this, headerBarViewModel, jalreraLib);
            ConvertToAscii = new ConvertToAsciiCommand(this, headerBarViewModel, jalreraLib);
            // Created last; only from this point are the getters usable.
            _posInteraction = new PosInteraction();
        }

        /// <summary>
        /// Every setter follows one pattern: compare with the stored model value, write only on a
        /// change, then raise PropertyChanged. Assigning the same value again, for example "00A4"
        /// over "00A4", raises no notification. Strings are compared by value, not by reference.
        /// </summary>
        public string CardInteractionCommand
        {
            get { return _posInteraction.InteractionRequest.CardInteractionCommand; }
            set
            {
                if (_posInteraction.InteractionRequest.CardInteractionCommand != value)
                {
                    _posInteraction.InteractionRequest.CardInteractionCommand = value;
                    OnPropertyChanged(nameof(CardInteractionCommand));
                }
            }
        }

        public string ApduCommand
        {
            get { return _posInteraction.InteractionRequest.ApduCommand; }
            set
            {
                if (_posInteraction.InteractionRequest.ApduCommand != value)
                {
                    _posInteraction.InteractionRequest.ApduCommand = value;
                    OnPropertyChanged(nameof(ApduCommand));
                }
            }
        }

        /// <summary>
        /// No range is checked for the int request properties here, so a negative or out-of-range
        /// value typed in the view reaches the model unchanged.
        /// </summary>
        public int HuntingTime
        {
            get { return _posInteraction.InteractionRequest.HuntingTime; }
            set
            {
                if (_posInteraction.InteractionRequest.HuntingTime != value)
                {
                    _posInteraction.InteractionRequest.HuntingTime = value;
                    OnPropertyChanged(nameof(HuntingTime));
                }
            }
        }

        public int MagOption
        {
            get { return _posInteraction.InteractionRequest.MagOption; }
            set
            {
                if (_posInteraction.InteractionRequest.MagOption != value)
                {
                    _posInteraction.InteractionRequest.MagOption = value;
                    OnPropertyChanged(nameof(MagOption));
                }
            }
        }

        public int IccOption
        {
            get { return _posInteraction.InteractionRequest.IccOption; }
            set
            {
                if (_posInteraction.InteractionRequest.IccOption != value)
                {
                    _posInteraction.InteractionRequest.IccOption = value;
                    OnPropertyChanged(nameof(IccOption));
                }
            }
        }

        public int CtlsOption
        {
            get { return _posInteraction.InteractionRequest.CtlsOption; }
            set
            {
                if (_posInteraction.InteractionRequest.CtlsOption != value)
                {
                    _posInteraction.InteractionRequest.CtlsOption = value;
                    OnPropertyChanged(nameof(CtlsOption));
                }
            }
        }

        public int SamSlot
        {
            get { return _posInteraction.InteractionRequest.SamSlot; }
            set
            {
                if (_posInteraction.InteractionRequest.SamSlot != value)
                {
                    _posInteraction.InteractionRequest.SamSlot = value;
                    OnPropertyChanged(nameof(SamSlot));
                }
            }
        }

        public int PowerOff
        {
            get { return _posInteraction.InteractionRequest.PowerOff; }
            set
            {
                if (_posInteraction.InteractionRequest.PowerOff != value)
                {
                    _posInteraction.InteractionRequest.PowerOff = value;
                    OnPropertyChanged(nameof(PowerOff));
                }
            }
        }

        public int LastCommand
        {
            get { return _posInteraction.InteractionRequest.LastCommand; }
            set
            {
                if (_posInteraction.InteractionRequest.LastCommand != value)
                {
                    _posInteraction.InteractionRequest.LastCommand = value;
                    OnPropertyChanged(nameof(LastCommand));
                }
            }
        }

        /// <summary>
        /// Response-side properties have public setters so results written through them refresh the
        /// view. Writing to the model directly would change the data but leave the view stale,
        /// because no notification would be raised.
        /// </summary>
        public int ResultCode
        {
            get { return _posInteraction.InteractionResponse.ResultCode; }
            set
            {
                if (_posInteraction.InteractionResponse.ResultCode != value)
                {
                    _posInteraction.InteractionResponse.ResultCode = value;
                    OnPropertyChanged(nameof(ResultCode));
                }
            }
        }

        public string Track1Data
        {
            get { return _posInteraction.InteractionResponse.Track1Data; }
            set
            {
                if (_posInteraction.InteractionResponse.Track1Data != value)
                {
                    _posInteraction.InteractionResponse.Track1Data = value;
                    OnPropertyChanged(nameof(Track1Data));
                }
            }
        }

        public string Track2Data
        {
            get { return _posInteraction.InteractionResponse.Track2Data; }
            set
            {
                if (_posInteraction.InteractionResponse.Track2Data != value)
                {
                    _posInteraction.InteractionResponse.Track2Data = value;
                    OnPropertyChanged(nameof(Track2Data));
                }
            }
        }

        public string Track3Data
        {
            get { return _posInteraction.InteractionResponse.Track3Data; }
            set
            {
                if (_posInteraction.InteractionResponse.Track3Data != value)
                {
                    _posInteraction.InteractionResponse.Track3Data = value;
                    OnPropertyChanged(nameof(Track3Data));
                }
            }
        }

        public string IccCardType
        {
            get { return _posInteraction.InteractionResponse.IccCardType; }
            set
            {
                if (_posInteraction.InteractionResponse.IccCardType != value)
                {
                    _posInteraction.InteractionResponse.IccCardType = value;
                    OnPropertyChanged(nameof(IccCardType));
                }
            }
        }

        public string ClessCardType
        {
            get { return _posInteraction.InteractionResponse.ClessCardType; }
            set
            {
                if (_posInteraction.InteractionResponse.ClessCardType != value)
                {
                    _posInteraction.InteractionResponse.ClessCardType = value;
                    OnPropertyChanged(nameof(ClessCardType));
                }
            }
        }

        /// <summary>
        /// Setting Response notifies only Response; this setter does not update ResponseHex or
        /// ResponseAscii.
        /// </summary>
        public string Response
        {
            get { return _posInteraction.InteractionResponse.Response; }
            set
            {
                if (_posInteraction.InteractionResponse.Response != value)
                {
                    _posInteraction.InteractionResponse.Response = value;
                    OnPropertyChanged(nameof(Response));
                }
            }
        }

        /// <summary>
        /// The response in its hex and ASCII forms, between which ConvertToAsciiCommand switches
        /// Response.
        /// </summary>
        public string? ResponseHex
        {
            // Declared nullable, so it may hold null; assigning null while it is already null
            // raises no notification.
            get => _posInteraction.InteractionResponse.ResponseHex;
            set
            {
                if (_posInteraction.InteractionResponse.ResponseHex != value)
                {
                    _posInteraction.InteractionResponse.ResponseHex = value;
                    OnPropertyChanged(nameof(ResponseHex));
                }
            }
        }

        public string? ResponseAscii
        {
            get => _posInteraction.InteractionResponse.ResponseAscii;
            set
            {
                if (_posInteraction.InteractionResponse.ResponseAscii != value)
                {
                    _posInteraction.InteractionResponse.ResponseAscii = value;
                    OnPropertyChanged(nameof(ResponseAscii));
                }
            }
        }

        /// <summary>
        /// Get-only and set once in the constructor, so bindings to the commands never need change
        /// notifications.
        /// </summary>
        public ICommand CardInteraction { get; }
        public ICommand ConvertToAscii { get; }
    }
}
