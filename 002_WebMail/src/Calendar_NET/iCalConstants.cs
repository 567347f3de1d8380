/*
 * Shared iCalendar constants: date format patterns for local-with-timezone, UTC and all-day
 * values, fixed ID prefixes, and mutable static settings including interval codes for day, week,
 * month and year.
 */
namespace Calendar_NET
{
	internal class iCalConstants
	{
		public const string DateFormatTzid = @"yyyyMMddTHHmmss";
		public const string DateFormatUtc = @"yyyyMMddTHHmmssZ";
		public const string DateFormatAllDay = @"yyyyMMdd";
		public const string CalendarIDPreffix = @"5765624D61696C50726F";
		public const string EventIDPreffix = @"040000008200E00074C5B7101A82E008";
		public static string WEBMAIL_ADDRESS = @"http://www.allavo.com";

		public static string WEBMAIL_DOMAIN;

		public static string ALLAVO_PRODUCT_NAME = @"AllaVo WebMail Pro";

		public static int DAY = 0;
		public static int WEEK = 1;
		public static int MONTH = 2;
		public static int YEAR = 3;
	}
}
