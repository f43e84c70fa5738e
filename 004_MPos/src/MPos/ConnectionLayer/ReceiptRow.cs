/*
 * One line of receipt text, paired with a bit-flag attribute built from the ROW_ATTRIBUTE
 * constants.
 */
using System;

namespace MPos.ConnectionLayer
{
	public class ReceiptRow
	{
		/** ROW attributes
		 */
		public const int ROW_ATTRIBUTE_DOUBLE_HEIGHT = 0x01;
		public const int ROW_ATTRIBUTE_COMPRESSED = 0x02;
		public const int ROW_ATTRIBUTE_SIGNATURE = 0x04; // row used for signature
		public const int ROW_ATTRIBUTE_CLIENT = 0x08;
		public const int ROW_ATTRIBUTE_MERCHANT = 0x10;

		private string text;
		private int attribute;

		public ReceiptRow(String text, int flag)
		{
			this.text = text;
			// Flags are stored as given and may be combined; for example, 0x04 | 0x08 = 0x0C marks
			// a client row used for signature.
			this.attribute = flag;
		}

		public string getText()
		{
			return text;
		}

		public int getAttribute()
		{
			return attribute;
		}
	}
}
