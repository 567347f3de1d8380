/*
 * Builds one DateTime from a year-month-day digit string and an hours:minutes string, starting
 * from DateTime.MinValue so either part may be empty.
 */
using System;

namespace Calendar_NET
{
	/// <summary>
	/// Calendar helper functions.
	/// </summary>
	public class CalendarUtils
	{
		public static DateTime GetDateTime(string date, string time)
		{
			DateTime dateTime = DateTime.MinValue;

			if (!string.IsNullOrEmpty(date))
			{
				// Fixed positions: characters 0–3 are the year, 4–5 the month, 6–7 the day.
				dateTime = new DateTime(int.Parse(date.Substring(0, 4)), int.Parse(date.Substring(4, 2)), int.Parse(date.Substring(6, 2)));
			}
			if (!string.IsNullOrEmpty(time))
			{
				// "9:30" adds 9 hours and 30 minutes; any further colon-separated part is ignored.
				string[] timeParts = time.Split(':');
				dateTime = dateTime.AddHours(Double.Parse(timeParts[0]));
				dateTime = dateTime.AddMinutes(Double.Parse(timeParts[1]));
			}
			return dateTime;
		}

		public CalendarUtils()
		{
		}
	}
}
