using System;
using System.Globalization;
using WebMail.Constants;

namespace WebMail
{
	/// <summary>
	/// A date (UTC, or local when its Kind says so) as the account's user sees it: in the user's time zone
	/// (UTC without an account, as in the archive viewer).
	/// </summary>
	public class DateFormatting
	{
		private readonly DateTime _date;

		public DateFormatting(Account account, DateTime date)
		{
			_date = date.Kind == DateTimeKind.Local ? date.ToUniversalTime() : date;
			TimeZoneItem zone = account == null ? null : new TimeZones()[account.UserOfAccount.Settings.DefaultTimeZone];
			if (zone != null && _date > DateTime.MinValue.AddDays(1))
			{
				TimeSpan offset = TimeSpan.Parse(zone.Offset.TrimStart('+'), CultureInfo.InvariantCulture);
				_date = _date.Add(offset);
			}
		}

		/// <summary>e.g. "Mon, 05 Feb 2024 14:30"</summary>
		public string FullDate
		{
			get { return _date.ToString("ddd, dd MMM yyyy HH:mm", CultureInfo.InvariantCulture); }
		}
	}
}
