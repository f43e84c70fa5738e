/*
 * Maps 0 to STRING, 1 to PICTURE_BMP, 2 to PICTURE_PNG and 3 to PICTURE_JPG. Any other value keeps
 * the initial STRING, so GetValue(7) returns STRING and cannot be told apart from GetValue(0).
 */
namespace MobilePosAdapter
{
    public class DataAcquisitionFormatCodeExtension
    {
        public static DataAcquisitionFormatCode GetValue(int value)
        {
            DataAcquisitionFormatCode ret = DataAcquisitionFormatCode.STRING;
            switch (value)
            {
                case 0:
                    ret = DataAcquisitionFormatCode.STRING;
                    break;
                case 1:
                    ret = DataAcquisitionFormatCode.PICTURE_BMP;
                    break;
                case 2:
                    ret = DataAcquisitionFormatCode.PICTURE_PNG;
                    break;
                case 3:
                    ret = DataAcquisitionFormatCode.PICTURE_JPG;
                    break;
            }
            return ret;
        }
    }
}
