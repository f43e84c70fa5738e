namespace Connection.Layer.Csharp.Demo.src.ViewModel.HeaderBar
{
    /// <summary>
    /// Statuses the tab commands show in the header bar by name while an operation runs and once
    /// it completes.
    /// </summary>
    public enum PosStatusJava
    {
        POS_PAYMENT_RUNNING,
        POS_PAYMENT_COMPLETED,
        POS_PAYMENT_REVERSAL_RUNNING,
        POS_PAYMENT_REVERSAL_COMPLETED,
        POS_LOCAL_TOTALS_RUNNING,
        POS_LOCAL_TOTALS_COMPLETED,
        POS_DAILY_TOTALS_RUNNING,
        POS_DAILY_TOTALS_COMPLETED,
        POS_HOST_TOTALS_RUNNING,
        POS_HOST_TOTALS_COMPLETED
    }
}
