/*
 * Ordered list of receipt rows, appended in the order they are added, with a check for any
 * signature row.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace MPos.ConnectionLayer
{
	public class Receipt
	{
		protected List<ReceiptRow> rows = new List<ReceiptRow>();

		public void addReceiptRow(ReceiptRow row)
		{
			rows.Add(row);
		}

		public List<ReceiptRow> getRows()
		{
			return rows;
		}

		public int getNumReceiptRows()
		{
			return rows.Count();
		}

		public ReceiptRow getReceiptRowByRowNumber(int rowNumber)
		{
			// Row numbers are 1-based, so row 1 is index 0; passing 0, or a number above the row
			// count, makes ElementAt throw ArgumentOutOfRangeException.
			return rows.ElementAt(rowNumber - 1);
		}

		/** 
		 * Checks if signature on receipt is required
		 * 
		 * @return true if signature on receipt is required
		 */
		public bool isSignatureRequired()
		{
			foreach (ReceiptRow receiptRow in rows)
			{
				if ((receiptRow.getAttribute() & ReceiptRow.ROW_ATTRIBUTE_SIGNATURE) != 0)
				{
					return true;
				}
			}
			return false;
		}

	}
}
