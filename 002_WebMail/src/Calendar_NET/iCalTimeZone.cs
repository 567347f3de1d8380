/*
 * Builds the text of one VTIMEZONE block from the values given to the constructor. The constructor
 * splits an offset such as "+05:30" into direction, hours and minutes in _tzoffset. createTimeZone
 * then concatenates TZID, the optional LAST-MODIFIED and TZURL lines, and the DAYLIGHT and
 * STANDARD sub-blocks. The two sub-blocks derive their offsets from that dictionary one hour
 * apart. Helpers return null for absent parts, and string concatenation in C# appends nothing for
 * null, so those lines are simply left out.
 */
using System.Collections;

namespace Calendar_NET
{
    using System;

	internal class iCalTimeZone
	{
		public string stringDelimeter;
	    public string _tzid;
	    public string _last_mod;
	    public string _tzurl;
		public string _tz_daylight_name;
		public string _tz_standard_name;
		public string _comment;
		public string _tz_standard_date;
		public string _tz_daylight_date;
		public IDictionary _tzoffset = new System.Collections.Specialized.OrderedDictionary();

		/// <summary>
		/// tzoffset must be a sign followed by HH:MM; a null offset becomes +00:00.
		/// </summary>
		public iCalTimeZone(string tzoffset, string tzid, string standard_name, string daylight_name, string standard_date,
		                    string daylight_date, string comment)
		{
			this.stringDelimeter = "\r\n";
			this._tzid = tzid;
			this._last_mod = null;
			this._tzurl = null;
			this._tz_daylight_name = daylight_name;
			this._tz_standard_name = standard_name;
			this._comment = comment;
			if (tzoffset != null)
			{
				string tmp_tzoffset_direction = tzoffset.Substring(0, 1);
				string tmp_tzoffset_time = tzoffset.Substring(1);
				string[] tmp_tzoffset_parts = tmp_tzoffset_time.Split(':');
				string tmp_tzoffset_hour = tmp_tzoffset_parts[0];
				string tmp_tzoffset_minute = tmp_tzoffset_parts[1];
				this._tzoffset["direction"] = tmp_tzoffset_direction;
				this._tzoffset["hours"] = tmp_tzoffset_hour;
				this._tzoffset["minutes"] = tmp_tzoffset_minute;
			}
			else
			{
				this._tzoffset["direction"] = "+";
				this._tzoffset["hours"] = "00";
				this._tzoffset["minutes"] = "00";
			}
			this._tz_standard_date = standard_date;
			this._tz_daylight_date = daylight_date;
		}

		/// <summary>
		/// DAYLIGHT is built before STANDARD. createTzOffsetProp can rewrite the shared direction
		/// entry, so the order decides which direction each block sees.
		/// </summary>
		public string createTimeZone()
		{
			string tmp;
			tmp = "BEGIN:VTIMEZONE" + this.stringDelimeter;
			tmp = tmp + this.createTzidProp(this._tzid);
			tmp = tmp + this.createLastModProp(this._last_mod);
			tmp = tmp + this.createTzUrlProp(this._tzurl);
			tmp = tmp + this.createDayLight();
			tmp = tmp + this.createStandard();
			tmp = tmp + "END:VTIMEZONE" + this.stringDelimeter;
			return tmp;
		}

		public string createTzidProp(string timeZoneName)
		{
			if (timeZoneName == null)
			{
				// A null name falls back to a fixed default TZID; an empty string is written as
				// given.
				timeZoneName = "Europe/London";
			}
			return "TZID:" + timeZoneName + this.stringDelimeter;
		}

		public string createLastModProp(string last_mod)
		{
			if (!string.IsNullOrEmpty(last_mod))
			{
				return "LAST-MODIFIED:" + last_mod + this.stringDelimeter;
			}
			return null;
		}

		public string createTzUrlProp(string tzurl)
		{
			if (!string.IsNullOrEmpty(tzurl))
			{
				return "TZURL:" + tzurl + this.stringDelimeter;
			}
			return null;
		}

		public string createDayLight()
		{
			string tmp;
			tmp = "BEGIN:DAYLIGHT" + this.stringDelimeter;
			tmp = tmp + this.createTzOffsetProp(this._tzoffset, false);
			tmp = tmp + this.createTzNameProp(this._tz_daylight_name);
			tmp = tmp + this.createTimeZoneDate(this._tz_daylight_date);
			tmp = tmp + "END:DAYLIGHT" + this.stringDelimeter;
			return tmp;
		}

		public string createStandard()
		{
			string tmp;
			tmp = "BEGIN:STANDARD" + this.stringDelimeter;
			tmp = tmp + this.createTzOffsetProp(this._tzoffset, true);
			tmp = tmp + this.createTzNameProp(this._tz_standard_name);
			tmp = tmp + this.createTimeZoneDate(this._tz_standard_date);
			tmp = tmp + "END:STANDARD" + this.stringDelimeter;
			return tmp;
		}

		/// <summary>
		/// TZOFFSETFROM the zone's offset and TZOFFSETTO one hour later; swapped for the STANDARD
		/// block (standard).
		/// </summary>
		public string createTzOffsetProp(IDictionary tz_from, bool standard)
		{
			// Example: +05 with 30 minutes gives from +0530 and to +0630. With "-", hours drop, so
			// -05 becomes -0400. +14 would become 15, which wraps to -11 and also writes "-" back
			// into the dictionary passed in.
			if (tz_from != null)
			{
				string tzofrom = tz_from["direction"].ToString() + tz_from["hours"].ToString() + tz_from["minutes"].ToString();

				int hr_int = int.Parse(tz_from["hours"].ToString());
				if(tz_from["direction"].ToString() == "-")
				{
					hr_int--;
				}
				else
				{
					hr_int++;
					if(hr_int == 15)
					{
						hr_int = 11;
						tz_from["direction"] = "-";
					}
				}
				string hr = hr_int < 10 ? "0"+hr_int.ToString() : hr_int.ToString();
				string min = tz_from["minutes"].ToString();
				string tzoto = tz_from["direction"].ToString() + hr + min;
				string tzOffsetProp;
				tzOffsetProp = "TZOFFSETFROM:" + (standard ? tzoto : tzofrom) + this.stringDelimeter;
				return tzOffsetProp + "TZOFFSETTO:" + (standard ? tzofrom : tzoto) + this.stringDelimeter;
			}
			else
			{
				// Fallback when no offset dictionary is given: +0000 and +0100, swapped for
				// STANDARD the same way.
				string tzofrom = "+0000";
				string tzoto = "+0100";
				string tzOffsetProp;
				tzOffsetProp = "TZOFFSETFROM:" + (standard ? tzoto : tzofrom) + this.stringDelimeter;
				return tzOffsetProp + "TZOFFSETTO:" + (standard ? tzofrom : tzoto) + this.stringDelimeter;
			}
			
		}

		public string createTzNameProp(string name)
		{
			if (name != null)
			{
				name = name.Trim();
				if (!string.IsNullOrEmpty(name))
				{
					return "TZNAME:" + name + this.stringDelimeter;
				}
			}
			return null;
		}

		/// <summary>
		/// Not called by createTimeZone, so _comment never reaches the output.
		/// </summary>
		public string createCommentProp(string comment)
		{
			if (!string.IsNullOrEmpty(comment))
			{
				comment = comment.Trim();
				if (!string.IsNullOrEmpty(comment))
				{
					return "COMMENT:" + comment + this.stringDelimeter;
				}
			}
			return null;
		}

		/// <summary>
		/// The transition date is written as the sub-block's DTSTART exactly as given.
		/// </summary>
		public string createTimeZoneDate(string date)
		{
			if (!string.IsNullOrEmpty(date))
			{
				return "DTSTART:" + date + this.stringDelimeter;
			}
			return null;
		}
	}
}
