/*
 * Reads a national identity card through the library and shows the outcome. It checks that the
 * library is started, marks the header bar as running, and awaits the read using the view model's
 * timeout and selected card type. It then sets a completed or failed status and the current POS
 * event. On success it copies every result field into the view model, whose setters raise the
 * change notifications the view needs. On failure the view model keeps whatever values the
 * previous read left.
 */
using Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar;
using Connection.Layer.Csharp.Demo.src.ViewModel.TabControl.Other;
using Connection.Layer.Csharp.Lib;

namespace Connection.Layer.Csharp.Demo.src.Commands.TabControl.Dll;

public class ReadNationalCardCommand : TabControlCommonAsyncCommand
{
    private readonly ReadNationalCardViewModel _readNationalCardViewModel;

    public ReadNationalCardCommand(ReadNationalCardViewModel readNationalCardViewModel, HeaderBarViewModel headerBarViewModel,
        JalreraLibApi jalreraLib) : base(headerBarViewModel, jalreraLib)
    {
        _readNationalCardViewModel = readNationalCardViewModel;
    }

    public override async Task ExecuteAsync(object? parameter)
    {
        // The read goes ahead only when IsStartedUp returns exactly 1. Any other value returns at
        // once, without changing the header bar status.
        if (JalreraLib.IsStartedUp() != 1)
        {
            return;
        }

        HeaderBar.PosStatus = nameof(PosAdapterStatus.READ_NATIONAL_CARD_RUNNING);

        // With no selection the type falls back to index 0. Picking "CIE" in the view model sends
        // 2.
        int selectedType = _readNationalCardViewModel.CardTypeSelected == null ? 0 : _readNationalCardViewModel.CardTypeSelected.Index;

        // The timeout is passed through unchanged; its default comes from the view model (100000).
        var res = await JalreraLib.ReadNationalCard(_readNationalCardViewModel.WaitCardTimeoutRequest, selectedType);

        // A null result is the only failure signal checked here. A non-null result is treated as
        // completed whatever its contents.
        if (res != null)
        {
            HeaderBar.PosStatus = nameof(PosAdapterStatus.READ_NATIONAL_CARD_COMPLETED);
            // The event is read after the read has finished, so it reflects the outcome just
            // reported.
            HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
            // The fields are assigned one by one, so each setter raises its own notification only
            // if its value changed.
            _readNationalCardViewModel.CardType = res.cardType;
            _readNationalCardViewModel.FiscalCode = res.fiscalCode;
            _readNationalCardViewModel.CardIdNumber = res.cardIdNumber;
            _readNationalCardViewModel.ExpirationDate = res.expirationDate;
            _readNationalCardViewModel.FamilyName = res.familyName;
            _readNationalCardViewModel.GivenName = res.givenName;
            _readNationalCardViewModel.IssueDate = res.issueDate;
            _readNationalCardViewModel.Gender = res.gender;
            _readNationalCardViewModel.BirthDate = res.birthDate;
            _readNationalCardViewModel.BirthCity = res.birthCity;
            _readNationalCardViewModel.BirthProvince = res.birthProvince;
            _readNationalCardViewModel.CityOfResidence = res.cityOfResidence;
            _readNationalCardViewModel.ProvinceOfResidence = res.provinceOfResidence;
        }
        else
        {
            // The result fields are not cleared on failure, so the data from an earlier successful
            // read stays on screen.
            HeaderBar.PosStatus = nameof(PosAdapterStatus.READ_NATIONAL_CARD_FAILED);
            HeaderBar.PosAdapterEvent = JalreraLib.GetPosEvent();
        }
    }
}
