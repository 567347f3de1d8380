namespace WebMail.Constants
{
	/// <summary>
	/// The time zones a user or the site can choose; the id is the index, as the settings and the
	/// calendar's user data store it.
	/// </summary>
	public class TimeZones
	{
		private static readonly TimeZoneItem[] _items = new TimeZoneItem[] {
			new TimeZoneItem("-12:00", "(GMT-12:00) International Date Line West"),
			new TimeZoneItem("-11:00", "(GMT-11:00) Midway Island, Samoa"),
			new TimeZoneItem("-10:00", "(GMT-10:00) Hawaii"),
			new TimeZoneItem("-09:00", "(GMT-09:00) Alaska"),
			new TimeZoneItem("-08:00", "(GMT-08:00) Pacific Time (US & Canada)"),
			new TimeZoneItem("-07:00", "(GMT-07:00) Mountain Time (US & Canada)"),
			new TimeZoneItem("-06:00", "(GMT-06:00) Central Time (US & Canada)"),
			new TimeZoneItem("-05:00", "(GMT-05:00) Eastern Time (US & Canada)"),
			new TimeZoneItem("-04:00", "(GMT-04:00) Atlantic Time (Canada)"),
			new TimeZoneItem("-03:30", "(GMT-03:30) Newfoundland"),
			new TimeZoneItem("-03:00", "(GMT-03:00) Buenos Aires, Brasilia"),
			new TimeZoneItem("-02:00", "(GMT-02:00) Mid-Atlantic"),
			new TimeZoneItem("-01:00", "(GMT-01:00) Azores, Cape Verde Is."),
			new TimeZoneItem("00:00", "(GMT) Greenwich Mean Time: Dublin, Lisbon, London"),
			new TimeZoneItem("+01:00", "(GMT+01:00) Amsterdam, Berlin, Paris, Rome"),
			new TimeZoneItem("+02:00", "(GMT+02:00) Athens, Helsinki, Cairo, Kyiv"),
			new TimeZoneItem("+03:00", "(GMT+03:00) Moscow, Istanbul, Nairobi"),
			new TimeZoneItem("+03:30", "(GMT+03:30) Tehran"),
			new TimeZoneItem("+04:00", "(GMT+04:00) Abu Dhabi, Baku, Tbilisi"),
			new TimeZoneItem("+04:30", "(GMT+04:30) Kabul"),
			new TimeZoneItem("+05:00", "(GMT+05:00) Islamabad, Karachi, Tashkent"),
			new TimeZoneItem("+05:30", "(GMT+05:30) Chennai, Kolkata, Mumbai, New Delhi"),
			new TimeZoneItem("+05:45", "(GMT+05:45) Kathmandu"),
			new TimeZoneItem("+06:00", "(GMT+06:00) Almaty, Dhaka"),
			new TimeZoneItem("+06:30", "(GMT+06:30) Yangon"),
			new TimeZoneItem("+07:00", "(GMT+07:00) Bangkok, Hanoi, Jakarta"),
			new TimeZoneItem("+08:00", "(GMT+08:00) Beijing, Hong Kong, Perth, Singapore"),
			new TimeZoneItem("+09:00", "(GMT+09:00) Osaka, Seoul, Tokyo"),
			new TimeZoneItem("+09:30", "(GMT+09:30) Adelaide, Darwin"),
			new TimeZoneItem("+10:00", "(GMT+10:00) Brisbane, Guam, Sydney"),
			new TimeZoneItem("+11:00", "(GMT+11:00) Magadan, Solomon Is."),
			new TimeZoneItem("+12:00", "(GMT+12:00) Auckland, Fiji"),
			new TimeZoneItem("+13:00", "(GMT+13:00) Nuku'alofa"),
		};

		/// <summary>The zone with this id, or null.</summary>
		public TimeZoneItem this[int id]
		{
			get { return (id >= 0 && id < _items.Length) ? _items[id] : null; }
		}
	}

	public class TimeZoneItem
	{
		private string _offset;
		private string _name;

		public TimeZoneItem(string offset, string name)
		{
			_offset = offset;
			_name = name;
		}

		/// <summary>"[+-]HH:MM"</summary>
		public string Offset { get { return _offset; } }
		public string Name { get { return _name; } }
	}
}
