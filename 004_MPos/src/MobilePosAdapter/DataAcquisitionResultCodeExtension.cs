/*
 * Maps an integer result code to a DataAcquisitionResultCode through a switch. Values 0 to 5 each
 * have a member. Any other value, such as -1 or 6, returns RESULT_GENERIC_ERROR, the same result
 * as 3. The caller gets a member for every input and never an exception.
 */
namespace MobilePosAdapter
{
    public class DataAcquisitionResultCodeExtension
    {
        public static DataAcquisitionResultCode GetValue(int value)
        {
            switch (value)
            {
                case 0:
                    return DataAcquisitionResultCode.RESULT_DATA_ACQUISITION_SUCCESS;
                case 1:
                    return DataAcquisitionResultCode.RESULT_OPERATION_NOT_ALLOWED;
                case 2:
                    return DataAcquisitionResultCode.RESULT_HARDWARE_ERROR;
                case 3:
                    return DataAcquisitionResultCode.RESULT_GENERIC_ERROR;
                case 4:
                    return DataAcquisitionResultCode.RESULT_TIMEOUT;
                case 5:
                    return DataAcquisitionResultCode.RESULT_CANCELLED_BY_USER;
                default:
                    return DataAcquisitionResultCode.RESULT_GENERIC_ERROR;
            }
        }
    }
}
