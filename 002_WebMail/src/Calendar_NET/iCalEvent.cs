/*
 * Converts one calendar event between database rows and iCalendar VEVENT text, in either
 * direction. Going out, the DataRow constructor fills the fields and createEvent writes the VEVENT
 * lines, using the set helpers to build an RRULE and loading the reminder and attendees as it
 * goes. It also gives events without a UID one from a counter that the caller threads through
 * successive calls. Coming in, the caller fills ICalLines, calls InitFromICalLines to read them
 * into the same fields, then calls ProcessParsedEvent to create or update the stored event,
 * exclusion, reminder and attendee list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using WebMail;

namespace Calendar_NET
{
	internal class iCalEvent
	{
		public List<iCalLine> ICalLines
		{
			get { return _icalLines; }
		}
		public string UID
		{
			get { return _uid; }
		}

		protected List<iCalLine> _icalLines = new List<iCalLine>();

		/// <summary>
		/// Placeholder rule with no source line; InitFromICalLines replaces it only when an RRULE
		/// line is present.
		/// </summary>
		protected iCalRRule _rrule = new iCalRRule(null);
		protected string _description = string.Empty;
		/// <summary>
		/// DateTime.MinValue serves as "not set" for these dates; createEvent and
		/// ProcessParsedEvent test against it.
		/// </summary>
		protected DateTime _dtend = DateTime.MinValue;
		protected DateTime _dtstamp = DateTime.MinValue;
		protected DateTime _dtstart = DateTime.MinValue;
		protected DateTime _last_modified = DateTime.MinValue;
		protected DateTime _recurrence_id = DateTime.MinValue;
		protected string _summary = string.Empty;
		protected string _uid = string.Empty;

		protected IDictionary _organizer = new System.Collections.Specialized.OrderedDictionary();
		/// <summary>
		/// Alarm lead time in seconds; -1 means no TRIGGER was parsed, and ProcessParsedEvent
		/// clears the reminder for any value not above zero.
		/// </summary>
		protected int _valarmSeconds = -1;
		/// <summary>
		/// Mail addresses taken from ATTENDEE lines; ProcessParsedEvent syncs the event's
		/// appointments to this list.
		/// </summary>
		protected List<string> _attendees = new List<string>();

		/// <summary>
		/// Kept so createEvent can read the repeat columns (repeat_period, repeat_end, weekday
		/// flags and others) when building RRULE or RECURRENCE-ID.
		/// </summary>
		protected DataRow _event_data;
		protected int _event_id;
		protected byte _priority;
		protected string _time_zone_name;
		protected bool _all_day;
		protected bool _event_repeats;
		protected bool _is_exclusion;
		#region constructors
		internal iCalEvent()
		{
		}

		/// <summary>
		/// Reads the named columns of an event row; the last-modified and recurrence-date columns
		/// may be DBNull, which becomes DateTime.MinValue so createEvent treats them as unset.
		/// </summary>
		public iCalEvent(DataRow event_data, DateTime dtStamp) : this()
		{
			_event_data = event_data;
			_event_id = Convert.ToInt32(event_data["event_id"]);
			_description = Utils.ConvertFromDBString(null, event_data["event_text"].ToString());
			_dtend = Convert.ToDateTime(event_data["event_timetill"]);
			_dtstamp = dtStamp;
			_dtstart = Convert.ToDateTime(event_data["event_timefrom"]);
			_last_modified = event_data["event_last_modified"] != DBNull.Value ? Convert.ToDateTime(event_data["event_last_modified"]) : DateTime.MinValue;
			_recurrence_id = event_data["id_recurrence_date"] != DBNull.Value ? Convert.ToDateTime(event_data["id_recurrence_date"]) : DateTime.MinValue;
			_summary = Utils.ConvertFromDBString(null, event_data["event_name"].ToString());
			_uid = Utils.ConvertFromDBString(null, event_data["event_str_id"].ToString());
			_is_exclusion = Convert.ToBoolean(event_data["is_exclusion"]);
			_all_day = Convert.ToBoolean(event_data["event_allday"]);
			_event_repeats = Convert.ToBoolean(event_data["event_repeats"]);
			_time_zone_name = _time_zone_name != null ? _time_zone_name : "";
		}
		#endregion

		#region createEvent
		/// <summary>
		/// Writes a complete BEGIN:VEVENT..END:VEVENT block with CRLF line ends. The id and
		/// dtLastModified refs carry state across calls: a non-exclusion event bumps id and stamps
		/// dtLastModified with the current UTC time. An exclusion reuses whatever values the
		/// previous call left, so it shares them with the event processed before it.
		/// </summary>
		public string createEvent(ref int id, ref DateTime dtLastModified)
		{
			StringBuilder contentTextBuffer = new StringBuilder("BEGIN:VEVENT\r\n");
			contentTextBuffer.AppendFormat("CLASS:PUBLIC\r\n");
			if (!string.IsNullOrEmpty(_description))
			{
				// The first argument to JoinAndFold matches the length of the property prefix
				// written before the value ("DESCRIPTION:" is 12 characters, "SUMMARY:" 8, "UID:"
				// 4).
				contentTextBuffer.AppendFormat("DESCRIPTION:{0}\r\n", iCalendar.JoinAndFold(12, _description));
			}
			if (_all_day)
			{
				// All-day events are written as bare dates, e.g. 20240305, with no time part.
				contentTextBuffer.AppendFormat("DTEND;VALUE=DATE:{0}\r\n", _dtend.ToString("yyyyMMdd"));
			}
			else
			{
				// In this custom format 'T' and 'Z' are copied as literal text, so the DateTime is
				// printed as stored and no UTC conversion happens here.
				contentTextBuffer.AppendFormat("DTEND:{0}\r\n", _dtend.ToString("yyyyMMddTHHmmssZ"));
			}
			contentTextBuffer.AppendFormat("DTSTAMP:{0}\r\n", _dtstamp.ToString("yyyyMMddTHHmmssZ"));
			if (_all_day)
			{
				contentTextBuffer.AppendFormat("DTSTART;VALUE=DATE:{0}\r\n", _dtstart.ToString("yyyyMMdd"));
			}
			else
			{
				contentTextBuffer.AppendFormat("DTSTART:{0}\r\n", _dtstart.ToString("yyyyMMddTHHmmssZ"));
			}
			
			// Only an unset LAST-MODIFIED is filled in. Exclusions take the caller's
			// dtLastModified unchanged, while other events first refresh it to now.
			if(_last_modified == DateTime.MinValue)
			{
				if (!_is_exclusion)
				{
					dtLastModified = DateTime.Now.ToUniversalTime();
				}
				_last_modified = dtLastModified;
			}

			contentTextBuffer.AppendFormat("LAST-MODIFIED:{0}\r\n", _last_modified.ToString("yyyyMMddTHHmmssZ"));
			contentTextBuffer.AppendFormat("PRIORITY:5\r\n");
			if (_event_repeats)
			{
				// setRepeatProp may return null when no RRULE part could be built, in which case
				// no RRULE line is written.
				string rruleProp = setRepeatProp(_event_data);
				if (rruleProp != null)
				{
					contentTextBuffer.AppendFormat(rruleProp);
				}
			}
			else
			{
				if (_is_exclusion)
				{
					// An exclusion row without a stored recurrence date has it computed from its
					// parent's repeat settings: period, order, week number and the seven weekday
					// flags folded into a WeekDays mask.
					if (_recurrence_id == DateTime.MinValue)
					{
						DBHelper db = new DBHelper();
						DataTable dt = db.SelectRepeatEvent(_event_data["event_id"].ToString());
						if (dt != null && dt.Rows.Count > 0)
						{
							int repeatId = Convert.ToInt32(_event_data["id_repeat"]);
							DateTime start = Convert.ToDateTime(_event_data["rec_event_timefrom"]);
							RepeatPeriodEnum repeatPeriod = (RepeatPeriodEnum)Convert.ToInt32(dt.Rows[0]["repeat_period"]);
							int orderNum = Convert.ToInt32(dt.Rows[0]["repeat_order"]);
							int weekNum = Convert.ToInt32(dt.Rows[0]["week_number"]);
							WeekDays weekDays = WeekDays.None;
							if (Convert.ToInt32(dt.Rows[0]["sun"]) > 0)
							{
								weekDays |= WeekDays.Sunday;
							}
							if (Convert.ToInt32(dt.Rows[0]["mon"]) > 0)
							{
								weekDays |= WeekDays.Monday;
							}
							if (Convert.ToInt32(dt.Rows[0]["tue"]) > 0)
							{
								weekDays |= WeekDays.Tuesday;
							}
							if (Convert.ToInt32(dt.Rows[0]["wed"]) > 0)
							{
								weekDays |= WeekDays.Wednesday;
							}
							if (Convert.ToInt32(dt.Rows[0]["thu"]) > 0) {
								weekDays |= WeekDays.Thursday;
							}
							if (Convert.ToInt32(dt.Rows[0]["fri"]) > 0)
							{
								weekDays |= WeekDays.Friday;
							}
							if (Convert.ToInt32(dt.Rows[0]["sat"]) > 0)
							{
								weekDays |= WeekDays.Saturday;
							}
							_recurrence_id = iCalendar.GetDateTimeOfExclution(repeatId, start, repeatPeriod, orderNum, weekNum++, weekDays);
						}
					}
					// Written even when the lookup found no repeat row, in which case the value is
					// DateTime.MinValue formatted.
					contentTextBuffer.AppendFormat("RECURRENCE-ID:{0}\r\n", _recurrence_id.ToString("yyyyMMddTHHmmssZ"));
				}
			}
			contentTextBuffer.AppendFormat("SEQUENCE:0\r\n");
			if (!string.IsNullOrEmpty(_summary))
			{
				contentTextBuffer.AppendFormat("SUMMARY:{0}\r\n", iCalendar.JoinAndFold(8, _summary));
			}
			contentTextBuffer.AppendFormat("TRANSP:OPAQUE\r\n");
			Event ev;
			// Missing UIDs are built from the prefix plus the counter; e.g. id 41 on a
			// non-exclusion becomes 42 and UID prefix+"42". The new UID is saved back to the event
			// only if its stored string id is still empty.
			if (string.IsNullOrEmpty(_uid))
			{
				if(!_is_exclusion)
				{
					id += 1;
				}
				_uid = iCalConstants.EventIDPreffix + id.ToString(CultureInfo.InvariantCulture);
				ev = Event.Load(_event_id);
				if(string.IsNullOrEmpty(ev.EventStrID))
				{
					ev.EventStrID = _uid;
					ev.Save();
				}
			}
			contentTextBuffer.AppendFormat("UID:{0}\r\n", iCalendar.JoinAndFold(4, _uid));
			Reminder reminder;
			try
			{
				// Database errors while loading the reminder are logged and the VALARM is simply
				// omitted, so export continues.
				reminder = Reminder.Load(_event_id);
				if (reminder != null)
				{
					// RemindOffset is in seconds; integer division gives whole minutes, e.g. 900
					// becomes TRIGGER:-PT15M.
					var interval = reminder.RemindOffset / 60;
					contentTextBuffer.AppendFormat(
						"BEGIN:VALARM\r\nTRIGGER:-PT{0}M\r\nACTION:DISPLAY\r\nDESCRIPTION:Reminder\r\nEND:VALARM\r\n", interval);
				}
			}
			catch (CalendarDatabaseException dbEx)
			{
				Log.WriteException(dbEx);
			}
			// Passing -1 appears to load every appointment of the event; each becomes one ATTENDEE
			// line.
			List<Appointment> evApps = Appointment.LoadAllForEvent(_event_id, -1);
			foreach (Appointment evApp in evApps)
			{
				contentTextBuffer.AppendFormat("ATTENDEE:MAILTO:{0}\r\n", evApp.Email);
			}
			contentTextBuffer.AppendFormat("END:VEVENT\r\n");
			return contentTextBuffer.ToString();
		}
		#endregion

		#region SET functions

		/// <summary>
		/// Returns a GEO line only when both coordinates are non-empty, otherwise null.
		/// </summary>
		protected string setGeoProp(string latitude, string longitude)
		{
			if (!string.IsNullOrEmpty(latitude) && !string.IsNullOrEmpty(longitude))
			{
				return "GEO:" + latitude + ";" + longitude + "\r\n";
			}
			return null;
		}

		/// <summary>
		/// Builds ORGANIZER with an optional ;CN= name and :MAILTO: address, returning null when
		/// both are empty.
		/// </summary>
		protected string setOrganizerProp(IDictionary organizer)
		{
			if (organizer != null && organizer.Count > 0)
			{
				string tmpStrOrg = string.Empty;
				if (!string.IsNullOrEmpty(_organizer["name"].ToString()) || !string.IsNullOrEmpty(_organizer["email"].ToString()))
				{
					tmpStrOrg = "ORGANIZER";
				}
				if (!string.IsNullOrEmpty(_organizer["name"].ToString()))
				{
					tmpStrOrg = tmpStrOrg + ";CN=" + _organizer["name"];
				}
				if (!string.IsNullOrEmpty(_organizer["email"].ToString()))
				{
					tmpStrOrg = tmpStrOrg + ":MAILTO:" + _organizer["email"];
				}
				if (!string.IsNullOrEmpty(tmpStrOrg))
				{
					return tmpStrOrg + "\r\n";
				}
			}
			return null;
		}

		/// <summary>
		/// Assembles RRULE parts in a fixed order: FREQ, COUNT or UNTIL, INTERVAL, BYDAY, the month
		/// day, BYMONTH. Parts that come back null are skipped, and null is returned when none
		/// remain. repeat_end "1" selects COUNT, "2" selects UNTIL, and any other value gives an
		/// open-ended rule.
		/// </summary>
		protected string setRepeatProp(DataRow event_data)
		{
			if (event_data != null)
			{

				string count = null;
				string until = null;
				string byMonthDay = null;
				string byMonth = null;

				string freq = setFreqProp(event_data["repeat_period"].ToString());

				if (event_data["repeat_end"].ToString() == "1")
				{
					count = setCountProp(event_data["repeat_num"].ToString());
				}
				else
				{
					if (event_data["repeat_end"].ToString() == "2")
					{
						until = setUntilProp(event_data["repeat_until"].ToString());
					}
				}

				string interval = setIntervalProp(event_data["repeat_order"].ToString());
				string byDay = setByDayProp(event_data["sun"].ToString(), event_data["mon"].ToString(), event_data["tue"].ToString(),
				                            event_data["wed"].ToString(), event_data["thu"].ToString(), event_data["fri"].ToString(),
				                            event_data["sat"].ToString(), event_data["week_number"].ToString());

				// Monthly and yearly rules pin the day of month from the event start; yearly rules
				// also pin the start month.
				if (event_data["repeat_period"].ToString() == iCalConstants.MONTH.ToString() || event_data["repeat_period"].ToString() == iCalConstants.YEAR.ToString())
				{
					byMonthDay = _dtstart.ToString("dd");
				}

				if (event_data["repeat_period"].ToString() == iCalConstants.YEAR.ToString())
				{
					byMonth = "BYMONTH=" + _dtstart.ToString("MM");
				}

				List<string> values = new List<string>();
				if (freq != null)
				{
					values.Add(freq);
				}
				if (count != null)
				{
					values.Add(count);
				}
				if (until != null)
				{
					values.Add(until);
				}
				if (interval != null)
				{
					values.Add(interval);
				}
				if (byDay != null)
				{
					values.Add(byDay);
				}
				if (byMonthDay != null && event_data["week_number"] == null)
				{
					values.Add(byMonthDay);
				}
				if (byMonth != null)
				{
					values.Add(byMonth);
				}
				if (values.Count > 0)
				{
					return "RRULE:" + string.Join(";", values.ToArray()) + "\r\n";
				}
			}
			return null;
		}

		/// <summary>
		/// The stored period is offset by 3 into the list, so 0 gives DAILY, 1 WEEKLY, 2 MONTHLY
		/// and 3 YEARLY.
		/// </summary>
		protected string setFreqProp(string prop)
		{
			if (!string.IsNullOrEmpty(prop))
			{
				string[] freqTypes = new string[] { "SECONDLY", "MINUTELY", "HOURLY", "DAILY", "WEEKLY", "MONTHLY", "YEARLY" };
				List<string> freqArray = new List<string>(freqTypes);
				int freq_index = int.Parse(prop) + 3;
				return "FREQ=" + freqArray[freq_index];
			}
			return null;
		}

		protected string setCountProp(string prop)
		{
			if (!string.IsNullOrEmpty(prop))
			{
				// A zero or negative repeat count is written as COUNT=1.
				return "COUNT=" + (int.Parse(prop) > 0 ? prop : "1");
			}
			return null;
		}

		protected string setUntilProp(string timeStamp)
		{
			if (!string.IsNullOrEmpty(timeStamp))
			{
				DateTime dt = DateTime.Parse(timeStamp);
				// Seconds are always written as 00, e.g. 2024-03-05 14:30:45 becomes
				// UNTIL=20240305T143000Z.
				return "UNTIL=" + dt.ToString("yyyy") + dt.ToString("MM") + dt.ToString("dd") + "T" + dt.ToString("HH") + dt.ToString("mm") + "00Z";
			}
			return null;
		}

		protected string setIntervalProp(string prop)
		{
			// An interval of 1 is the iCalendar default and is omitted, as is any smaller value.
			if (!string.IsNullOrEmpty(prop) && int.Parse(prop) > 1)
			{
				return "INTERVAL=" + prop;
			}
			return null;
		}

		/// <summary>
		/// All seven flags must be present or null is returned. Flags equal to 1 give codes in
		/// SU..SA order.
		/// </summary>
		protected string setByDayProp(string sun, string mon, string tue, string wed, string thu, string fri, string sat, string week_num)
		{
			if (!string.IsNullOrEmpty(sun) && !string.IsNullOrEmpty(mon) && !string.IsNullOrEmpty(tue) && !string.IsNullOrEmpty(wed)
			    && !string.IsNullOrEmpty(thu) && !string.IsNullOrEmpty(fri) && !string.IsNullOrEmpty(sat))
			{
				List<string> byDayArray = new List<string>();
				if (int.Parse(sun) == 1)
				{
					byDayArray.Add("SU");
				}
				if (int.Parse(mon) == 1)
				{
					byDayArray.Add("MO");
				}
				if (int.Parse(tue) == 1)
				{
					byDayArray.Add("TU");
				}
				if (int.Parse(wed) == 1)
				{
					byDayArray.Add("WE");
				}
				if (int.Parse(thu) == 1)
				{
					byDayArray.Add("TH");
				}
				if (int.Parse(fri) == 1)
				{
					byDayArray.Add("FR");
				}
				if (int.Parse(sat) == 1)
				{
					byDayArray.Add("SA");
				}
				if (byDayArray.Count > 0)
				{
					// With a week number only the first selected day is used. Week 0..3 becomes
					// ordinal 1..4 and 4 or more becomes -1 (last), e.g. week 1 with Monday gives
					// BYDAY=2MO. Without a week number every selected day is listed, e.g.
					// BYDAY=MO,WE.
					if (!string.IsNullOrEmpty(week_num))
					{
						int tmpWeekNum = int.Parse(week_num);
						string tmpWeekNumStr = tmpWeekNum < 4 ? (tmpWeekNum + 1).ToString() : "-1";
						return "BYDAY=" + tmpWeekNumStr + byDayArray[0];
					}
					return "BYDAY=" + string.Join(",", byDayArray.ToArray());
				}
			}
			return null;
		}

		protected string setByMonthDayProp(string timeStamp)
		{
			if (!string.IsNullOrEmpty(timeStamp))
			{
				DateTime dt = DateTime.Parse(timeStamp);
				return "BYMONTHDAY=" + dt.ToString("dd");
			}
			return null;
		}

		protected string setByMonthProp(string timeStamp)
		{
			if (!string.IsNullOrEmpty(timeStamp))
			{
				DateTime dt = DateTime.Parse(timeStamp);
				return "BYMONTH=" + dt.ToString("MM");
			}
			return null;
		}

		#endregion

        /// <summary>
        /// Fills the fields from ICalLines, but only when both DTSTART and DTEND are present;
        /// otherwise nothing changes. Each date that fails to parse is left at DateTime.MinValue
        /// because TryParseExact writes the default on failure.
        /// </summary>
        public void InitFromICalLines()
        {
            if (_icalLines.Count > 0) {
                iCalLine dtEnd = iCalLine.GetICalLineForKey("DTEND", _icalLines);
                iCalLine dtStart = iCalLine.GetICalLineForKey("DTSTART", _icalLines);
                if (dtEnd != null && dtStart != null) {
                    _all_day = false;
                    string endType = iCalLine.GetICalLineParameterValue("VALUE", dtEnd);
                    string startType = iCalLine.GetICalLineParameterValue("VALUE", dtStart);
                    // The event counts as all-day only when both DTSTART and DTEND carry
                    // VALUE=DATE.
                    if (String.Compare(endType, "DATE", StringComparison.InvariantCultureIgnoreCase) == 0 && 
                        String.Compare(startType, "DATE", StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
						_all_day = true;
                    }
                    _dtstart = DateTime.MinValue;
                    if (_all_day)
                    {
                        DateTime.TryParseExact(dtStart.Value, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _dtstart);
                    }
                    else if (dtStart.Value.EndsWith("Z", StringComparison.InvariantCultureIgnoreCase)) {
                        DateTime.TryParseExact(dtStart.Value, "yyyyMMddTHHmmssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out _dtstart);
                    }
                    else
                    {
                        DateTime.TryParseExact(dtStart.Value, "yyyyMMddTHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out _dtstart);
                    }
                    _dtend = DateTime.MinValue;
                    if (_all_day)
                    {
                        DateTime.TryParseExact(dtEnd.Value, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _dtend);
                    }
                    else if (dtStart.Value.EndsWith("Z", StringComparison.InvariantCultureIgnoreCase))
                    {
                        DateTime.TryParseExact(dtEnd.Value, "yyyyMMddTHHmmssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out _dtend);
                    }
                    else
                    {
                        DateTime.TryParseExact(dtEnd.Value, "yyyyMMddTHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out _dtend);
                    }

                    _description = iCalLine.GetValueForKey("DESCRIPTION", _icalLines);
                    string prio = iCalLine.GetValueForKey("PRIORITY", _icalLines);
                    byte.TryParse(prio, out _priority);
                    // Only the presence of RRULE is recorded here; its details go to _rrule below.
                    _event_repeats = iCalLine.GetValueForKey("RRULE", _icalLines) == null ? false : true;

                    _recurrence_id = DateTime.MinValue;
                    iCalLine recurrenceIdLine = iCalLine.GetICalLineForKey("RECURRENCE-ID", _icalLines);
                    if (recurrenceIdLine != null)
                    {
                        bool tmpIsDateFormat = false;
                        string recurrenceIdType = iCalLine.GetICalLineParameterValue("VALUE", recurrenceIdLine);
                        if (String.Compare(recurrenceIdType, "DATE", StringComparison.InvariantCultureIgnoreCase) == 0)
                        {
                            tmpIsDateFormat = true;
                        }
                        DateTime.TryParseExact(
                            iCalLine.GetValueForKey("RECURRENCE-ID", _icalLines),
                            tmpIsDateFormat ? "yyyyMMdd" : "yyyyMMddTHHmmssZ",
                            CultureInfo.InvariantCulture, tmpIsDateFormat ? (DateTimeStyles.None) : (DateTimeStyles.AdjustToUniversal), out _recurrence_id);
                    }
                    _summary = iCalLine.GetValueForKey("SUMMARY", _icalLines);
                    _last_modified = DateTime.MinValue;
                    // LAST-MODIFIED is read only in UTC form; ProcessParsedEvent compares it with
                    // the stored value to decide whether to overwrite.
                    DateTime.TryParseExact(iCalLine.GetValueForKey("LAST-MODIFIED", _icalLines), "yyyyMMddTHHmmssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out _last_modified);
                    _uid = iCalLine.GetValueForKey("UID", _icalLines);

                    iCalLine tmpRule = iCalLine.GetICalLineForKey("RRULE", _icalLines);
                    if (tmpRule != null) {
                        _rrule = new iCalRRule(tmpRule);
                        _rrule.InitFromICalLine();
                    }

                    iCalLine trigger = iCalLine.GetICalLineForKey("TRIGGER", _icalLines);
                    if (trigger != null) {
                        // TRIGGER is read as an XML duration and negated, e.g. -PT15M gives 15
                        // minutes, stored as 900 seconds. A positive trigger gives a negative
                        // value, which later clears the reminder.
                        int valarmMinutes = -(int)System.Xml.XmlConvert.ToTimeSpan(trigger.Value).TotalMinutes;
                        _valarmSeconds = valarmMinutes * 60;
                    }

                    List<iCalLine> tmpAttendees = iCalLine.GetICalLinesForKey("ATTENDEE", _icalLines);
                    foreach (iCalLine attendee in tmpAttendees)
                    {
                        if (!string.IsNullOrEmpty(attendee.Value))
                        {
                            string mailAddr = string.Empty;
                            int idx = attendee.Value.IndexOf(':');
                            if (idx >= 0)
                            {
                                if (idx < attendee.Value.Length - 1)
                                {
                                    mailAddr = attendee.Value.Substring(idx + 1);
                                }
                            }
                            else
                            {
                                mailAddr = attendee.Value;
                            }
                            if (!string.IsNullOrEmpty(mailAddr))
                            {
                                _attendees.Add(mailAddr.Trim());
                            }
                        }
                    }
                }
            }
        }

		/// <summary>
		/// Writes the parsed event into the given calendar. A RECURRENCE-ID makes it an exclusion
		/// of the parent event found by UID. Otherwise the event is matched by UID, created when
		/// absent, and updated only when the parsed LAST-MODIFIED is newer. Reminder and attendee
		/// syncing run for both new and existing events, whether or not the fields were updated.
		/// </summary>
		public void ProcessParsedEvent(int calendar_id)
		{
			DBHelper db = new DBHelper();
			int id = 0;
			if(_recurrence_id > DateTime.MinValue)
			{
				int repeat_id = 0;
				id = db.GetEventIDByStrID(calendar_id, _uid, out repeat_id); //getting the parent event id
                db.CreateExclusion(id, calendar_id, 0, _dtstart, _dtend, _summary, _description, _all_day, _last_modified, _recurrence_id);
			}
			else
			{
				Event ev = Event.Load(_uid);
				if(ev != null)
				{
					if(ev.EventLastModified < _last_modified)
					{
						bool hadRepeats = ev.EventRepeats > 0;
						ev.EventAllday = _all_day;
						ev.EventText = _description;
						ev.EventTimeTill = _dtend;
						ev.EventTimeFrom = _dtstart;
						ev.EventRepeats = (byte)(_event_repeats ? 1 : 0);
						ev.EventLastModified = _last_modified;
						ev.EventPriority = _priority;
						ev.EventName = _summary;
						ev.Save();
						// Existing repeat settings are cleared before the parsed rule is applied,
						// so an event that no longer repeats loses them.
						if(hadRepeats)
						{
							ev.ClearRepeats();
						}
						if(_event_repeats)
						{
							_rrule.ProcessParsedRRule(ev.EventID);
						}
					}
				}
				else
				{
					ev = Event.Create(calendar_id, _dtstart, _dtend, _all_day,
					                      _summary, _description, _priority, (byte)(_event_repeats ? 1 : 0), _uid, _last_modified);
					if(_event_repeats)
					{
						if(_rrule != null)
						{
							_rrule.ProcessParsedRRule(ev.EventID);
						}
					}
				}
				
				if (_valarmSeconds > 0)
				{
					Reminder reminder = ev.GetReminder();
					if (reminder != null)
					{
						reminder.RemindOffset = _valarmSeconds;
					}
					else
					{
						reminder = Reminder.Create(ev.EventID, (byte) 0, _valarmSeconds, 0, ev.IDUser);
					}
					ev.SetReminder(reminder);
				}
				else
				{
					ev.ClearReminder();
				}

				// Attendee sync: each parsed address is matched case-insensitively against
				// existing appointments. Matches are removed from the working list and unmatched
				// addresses get new appointments. Whatever remains in the list has no parsed
				// counterpart and is deleted.
				List<Appointment> appointments = Appointment.LoadAllForEvent(ev.EventID, -1);
				foreach (string email in _attendees)
				{
					int index = appointments.FindIndex(a => string.Compare(a.Email, email, StringComparison.InvariantCultureIgnoreCase) == 0);
					if (index < 0)
					{
						Appointment.Create(ev.EventID, email, 0, AppointmentStatusEnum.None);
					}
					else
					{
						appointments.RemoveAt(index);
					}
				}
				foreach (Appointment appointment in appointments)
				{
					appointment.Delete();
				}
			}
		}
	}
}
