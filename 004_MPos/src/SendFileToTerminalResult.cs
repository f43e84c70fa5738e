/// <summary>
/// Outcome codes for sending a file to a terminal; 0 is SUCCESS and 8 the generic error.
/// </summary>
public enum SendFileToTerminalResult
{
    SUCCESS = 0,
    ERR_FILE_NOT_FOUND = 1,
    ERR_FILE_ACCESS_DENIED = 2,
    ERR_NO_DISK_SPACE = 3,
    ERR_INVALID_FILE_TYPE = 4,
    ERR_INVALID_OWNER = 5,
    RESULT_POS_BUSY = 6,
    RESULT_POS_COMMUNICATION_ERROR = 7,
    ERR_GENERIC = 8
}
