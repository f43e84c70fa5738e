/*
 * Reads the local time once at construction and formats it into fixed strings for messages and
 * receipts.
 */
using System;

namespace MPos.ConnectionLayer
{
	public class TransactionDate
	{
		private string messageDate;
		private string messageTime;
		private string receiptDate;
		private string receiptTime;

		public TransactionDate()
		{
			DateTime dateTime = DateTime.Now;
			System.Globalization.Calendar invariantCalendar = System.Globalization.CultureInfo.InvariantCulture.Calendar;
			// Because DateTime.Now is read once, all four strings agree. The invariant calendar
			// keeps the fields independent of the current culture, and each field is zero-padded:
			// day 5, month 3 gives 05/03 on the receipt, hour 14, minute 7 gives 14:07, and the
			// receipt year is the year modulo 100.
			messageDate = String.Format("{0:d04}{1:d02}{2:d02}", invariantCalendar.GetYear(dateTime), invariantCalendar.GetMonth(dateTime), invariantCalendar.GetDayOfMonth(dateTime));
			messageTime = String.Format("{0:d02}{1:d02}{2:d02}", invariantCalendar.GetHour(dateTime), invariantCalendar.GetMinute(dateTime), invariantCalendar.GetSecond(dateTime));
			receiptDate = String.Format("{0:d02}/{1:d02}/{2:d02}", invariantCalendar.GetDayOfMonth(dateTime), invariantCalendar.GetMonth(dateTime), invariantCalendar.GetYear(dateTime) % 100);
			receiptTime = String.Format("{0:d02}:{1:d02}", invariantCalendar.GetHour(dateTime), invariantCalendar.GetMinute(dateTime));
		}

		public string getMessageDate()
		{
			return messageDate;
		}

		public string getMessageTime()
		{
			return messageTime;
		}

		public string getReceiptDate()
		{
			return receiptDate;
		}

		public string getReceiptTime()
		{
			return receiptTime;
		}
	}
}
