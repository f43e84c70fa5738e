/*
 * Holds named integer result codes running from 0 to 18 in steps of one, with
 * MPOS_OPERATION_SUCCESS as 0. The class has no other members, so codes are compared as plain
 * ints.
 */
namespace MPos.ConnectionLayer
{
    public class JalreraMposResult
    {
        public const int MPOS_OPERATION_SUCCESS = 0;
        public const int MPOS_ERR_NOT_AUTHENTICATED = 1;
        public const int MPOS_ABORTED_BY_USER = 2;
        public const int MPOS_CB2_INTERNAL_ERROR = 3;
        public const int MPOS_MISSING_MANDATORY_DATA = 4;
        public const int MPOS_INVALID_TID = 5;
        public const int MPOS_INVALID_STATUS = 6;
        public const int MPOS_INVALID_PASSWORD = 7;
        public const int MPOS_ERR_CLOSURE_FAILED = 8;
        public const int MPOS_ERR_JOURNAL_ERROR = 9;
        public const int MPOS_ERR_AUTHENTICATION = 10;
        public const int MPOS_ERR_LOG_DOWNLOAD_FAILED = 11;
        public const int MPOS_CONNECTION_ERROR = 12;
        public const int MPOS_CONNECTION_LOST = 13;
        public const int MPOS_HOST_ABORT_AAAA = 14;
        public const int MPOS_HOST_ABORT_BBBB = 15;
        public const int MPOS_HOST_ABORT_CCCC = 16;

        /// <summary>
        /// Numbering runs on unbroken after the blank line, so MPOS_LOG_FULL follows 16 as 17.
        /// </summary>
        public const int MPOS_LOG_FULL = 17;
        public const int MPOS_NO_LAST_PAY_DATA_AVALAIBLE = 18;
    }
}
