/*
 * Extension methods on TlvTags give the member's name through ToString, its integer value, and
 * that value as a byte array. The array's size comes from the value: up to 0xFF gives 1 byte, up
 * to 0xFFFF gives 2, up to 0xFFFFFF gives 3, and anything else 4. So 0xDF32 gives two bytes.
 */
using MPos.ConnectionLayer.Common;

namespace MobilePosAdapter
{
    public  static class EnumExtensions
    {
        public static string getFieldName(this TlvTags item)
        {
            return item.ToString();
        }

        public static int getTag(this TlvTags item)
        {
            return (int)item;
        }
        public  static byte[] getTagArray(this TlvTags item)
        {
            int size = 4;
            if ((int)item <= 0xFF)
            {
                size = 1;
            }
            else if ((int)item <= 0xFFFF)
            {
                size = 2;
            }
            else if ((int)item <= 0xFFFFFF)
            {
                size = 3;
            }

            return Utility.buildByteArrayFromNumericValue((int)item, size);
        }
    }
}
