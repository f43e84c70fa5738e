namespace Connection.Layer.Csharp.Lib.src
{
    /// <summary>
    /// Terminal status returned by MobilePosAdapter_getPosStatus, with the values of the connection
    /// layer's PosStatusCode.
    /// </summary>
    public enum MobilePosStatus
    {
        POS_STATUS_OPERATIVE = 1,
        POS_STATUS_DISCONNECTED = 2,
        POS_STATUS_TO_CONFIGURE = 3,
        POS_STATUS_TO_RECOVER = 4,
        POS_STATUS_TAMPERED = 5,
        POS_STATUS_OPERATION_IN_PROGRESS = 6,
        POS_STATUS_UNAUTHORIZED = 7
    }
}
