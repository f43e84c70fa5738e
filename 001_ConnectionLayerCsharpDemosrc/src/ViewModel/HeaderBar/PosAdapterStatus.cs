namespace Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar
{
    /// <summary>
    /// Statuses of the national card read shown in the header bar by name.
    /// </summary>
    public enum PosAdapterStatus
    {
        READ_NATIONAL_CARD_RUNNING,
        READ_NATIONAL_CARD_COMPLETED,
        READ_NATIONAL_CARD_FAILED
    }
}
