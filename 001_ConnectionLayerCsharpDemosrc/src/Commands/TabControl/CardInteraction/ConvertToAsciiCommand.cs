/*
 * Switches the card interaction response between its hex and ASCII forms each time the command
 * runs. It copies one of the view model's two prepared strings into Response and flips a flag that
 * lives in this command instance.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.CardInteraction;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.CardInteraction;

public class ConvertToAsciiCommand : TabControlCommonCommand
{

    private readonly CardInteractionViewModel _cardInteractionViewModel;

    /// <summary>
    /// Starts false, so the first Execute shows the ASCII text and the second goes back to hex.
    /// </summary>
    private bool isAsciiResultVisualized;
    public ConvertToAsciiCommand(CardInteractionViewModel cardInteractionViewModel, HeaderBarViewModel headerBarViewModel, JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
    {
        _cardInteractionViewModel = cardInteractionViewModel;
    }
    public override void Execute(object? parameter)
    {
        // The flag records only what this command last set, so Response is overwritten even if
        // something else changed it in between.
        if (isAsciiResultVisualized)
        {
            _cardInteractionViewModel.Response = _cardInteractionViewModel.ResponseHex;
            isAsciiResultVisualized = false;
        }
        else
        {
            _cardInteractionViewModel.Response = _cardInteractionViewModel.ResponseAscii;
            isAsciiResultVisualized = true;
        }
    }
}
