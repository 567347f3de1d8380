/*
 * Turns calendar data into iCalendar text and reads iCalendar text back, with static helpers for
 * text escaping, line folding and recurrence dates. createCalendar writes the VCALENDAR header,
 * creates and saves a relcalid if none is set, then appends one VEVENT per DataTable row through
 * iCalEvent, sharing an id counter and a last-modified stamp across rows. ParseICal splits CRLF
 * lines, joins folded lines, and uses BEGIN/END flags to send lines to the calendar or to the
 * current iCalEvent. InitFromICalLines then fills name, description and relcalid.
 * ProcessParsedCalendar merges the result into the stored Calendar and deletes stored events that
 * no imported UID matched.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Globalization;

namespace Calendar_NET
{
	class iCalendar
	{
		/// <summary>
		/// ParseICal fills ICalLines from BEGIN:VCALENDAR until the first nested BEGIN or a
		/// non-calendar END, and fills ICalEvents with each event once it is closed.
		/// </summary>
		public List<iCalLine> ICalLines = new List<iCalLine>();
		public List<iCalEvent> ICalEvents = new List<iCalEvent>();
		
		protected int _calendar_id = 0;
		protected string _name = String.Empty;
		protected string _desc = String.Empty;
		protected string _relcalid = String.Empty;
		/// <summary>
		/// Set once at the start of createCalendar and passed to every iCalEvent built for that
		/// export.
		/// </summary>
		protected DateTime _dtStamp = DateTime.MinValue;
		
		public string StrID {get { return _relcalid; }}
		
		/// <summary>
		/// Used by ParseICal; the field initializers already create both lists, and this
		/// constructor creates them again.
		/// </summary>
		internal iCalendar()
		{
			ICalLines = new List<iCalLine>();
			ICalEvents= new List<iCalEvent>();
		}
		
		public iCalendar(int calendar_id, string name, string desc, string relcalid): this()
		{
			this._calendar_id = calendar_id;
			this._name = name;
			this._desc = desc;
			this._relcalid = relcalid;
		}

		public string createCalendar(DataTable eventsArr, string timezone_offset) 
		{
			this._dtStamp = DateTime.Now.ToUniversalTime();
			StringBuilder sb = new StringBuilder("BEGIN:VCALENDAR\r\n"); 
			sb.Append("METHOD:PUBLISH\r\n");
			sb.AppendFormat("PRODID://{0}//{1} {2}//\r\n", iCalConstants.WEBMAIL_DOMAIN, iCalConstants.ALLAVO_PRODUCT_NAME, "5"); 
			sb.Append("VERSION:2.0\r\n");

			// The offsets 13 and 14 are the lengths of "X-WR-CALDESC:" / "X-WR-CALNAME:" and
			// "X-WR-RELCALID:", so the first folded segment fits in 75 columns together with its
			// property name.
			if (!String.IsNullOrEmpty(_desc))
				sb.AppendFormat("X-WR-CALDESC:{0}\r\n", JoinAndFold(13, this._desc));
			if (!String.IsNullOrEmpty(_name))
				sb.AppendFormat("X-WR-CALNAME:{0}\r\n", JoinAndFold(13, this._name));

			// A missing string id is built from the prefix plus the current UTC file time and
			// saved on the stored calendar, so later exports reuse the same X-WR-RELCALID.
			if (String.IsNullOrEmpty(this._relcalid))
			{
				this._relcalid = iCalConstants.CalendarIDPreffix+DateTime.Now.ToUniversalTime().ToFileTime().ToString(CultureInfo.InvariantCulture);
				Calendar cal = Calendar.Load(_calendar_id);
				cal.CalendarStrID = _relcalid;
				cal.Save();
			}
			sb.AppendFormat("X-WR-RELCALID:{0}\r\n", JoinAndFold(14, this._relcalid));

			if (eventsArr != null && eventsArr.Rows.Count > 0)
			{
				// get first id in all calendars for writing calendar-events with proper ids
				int id = 0;
				// id and dtLastModified are passed by ref, so each createEvent call can carry
				// changed values on to the next row.
				DateTime dtLastModified = DateTime.Now.ToUniversalTime();
				for (int i = 0; i < eventsArr.Rows.Count; i++)
				{
					sb.Append(this.createEvent(eventsArr.Rows[i], ref id, ref dtLastModified));
				}
			}
			sb.AppendFormat("END:VCALENDAR\r\n");
			
			return sb.ToString();
		}
		
		
		protected string createTimezoneProp(string timezone)
		{
			// A null timezone falls back to "UTC".
			if (timezone == null)
				timezone = "UTC";
			return "X-WR-TIMEZONE:"+timezone+"\r\n";
		}
		
		protected string createEvent(DataRow event_data, ref int id, ref DateTime dtLastModified)
		{
			iCalEvent ievent = new iCalEvent(event_data, this._dtStamp);
			return ievent.createEvent(ref id, ref dtLastModified);
		}
		
		protected iCalTimeZone createTimeZone()
		{
			return new iCalTimeZone(null, null, null, null, null, null, null);
		}

		/// <summary>
		/// Returns null when the text has no CRLF at all, so input with LF-only line ends yields no
		/// calendar.
		/// </summary>
		public static iCalendar ParseICal(string icalData)
		{
			iCalendar icalendar = null;
			iCalEvent icalevent = null;
			
			bool bInCalendar = false;
			bool bInEvent = false;
			bool bInAlarm = false;
			
			int cli = 0;
			int endoflineindex = icalData.IndexOf("\r\n");
			if (endoflineindex >= 0)
			{
				icalendar = new iCalendar();

				while (endoflineindex >= 0)
				{
					// read one ICal line
					StringBuilder sbLine 
						= new StringBuilder(icalData.Substring(cli, endoflineindex-cli));
					// cli moves past the CRLF to the first character of the next physical line.
					cli = endoflineindex + 2;
					
					// check next lines, if line wrapped
					if (cli < icalData.Length)
					{
						// there may be multiple wrapped lines
						bool bMoreWrappedLines = true;
						do 
						{
							// A line that begins with a space or tab continues the previous one.
							// Exactly one leading whitespace character is dropped. Example:
							// "SUMMARY:ab\r\n cd\r\n" becomes "SUMMARY:abcd". A last continuation
							// with no CRLF runs to the end of the text.
							if (cli < icalData.Length && (icalData[cli] == '\t' || icalData[cli] == ' '))
							{
								cli++;
								endoflineindex = icalData.IndexOf("\r\n", cli);
								if (endoflineindex < 0)
									endoflineindex = icalData.Length;
								sbLine.Append(icalData.Substring(cli, endoflineindex-cli));
								cli = Math.Min(endoflineindex + 2, icalData.Length);
							}
							else
								bMoreWrappedLines = false;
						} while (bMoreWrappedLines);
					}
					else
						cli = icalData.Length-1;
					
					// Lines for which iCalLine.Parse returns null change no flags and are not
					// stored.
					iCalLine ical_line = iCalLine.Parse(sbLine.ToString());
					
					if (ical_line != null)
					{
						// BEGIN:VALARM only sets the alarm flag and leaves the event flag on. Any
						// other unknown BEGIN, such as a timezone block, clears both flags, so its
						// lines are not stored anywhere.
						if (String.Compare(ical_line.Name, "BEGIN", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							if (String.Compare(ical_line.Value, "VCALENDAR", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								bInCalendar = true;
								bInEvent = false;
							}
							else if (String.Compare(ical_line.Value, "VEVENT", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								bInCalendar = false;
								bInEvent = true;
							}
							else if (String.Compare(ical_line.Value, "VALARM", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								bInAlarm = true;
							}
							else 
							{
								bInCalendar = false;
								bInEvent = false;
							}
						}
						// END:VEVENT clears the event flag before the routing below, so the
						// pending event is closed on that same line and the END line is not added
						// to it. An unknown END clears the calendar flag as well.
						if (String.Compare(ical_line.Name, "END", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							if (String.Compare(ical_line.Value, "VCALENDAR", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								bInCalendar = false;
							}
							else if (String.Compare(ical_line.Value, "VEVENT", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								bInEvent = false;
							}
							else if (String.Compare(ical_line.Value, "VALARM", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								bInAlarm = false;
							}
							else 
							{
								bInCalendar = false;
								bInEvent = false;
							}
						}

						// The BEGIN:VCALENDAR line itself is stored because the flag is set just
						// above.
						if (bInCalendar)
						{
							// add ical line to calendar lines collection
							icalendar.ICalLines.Add(ical_line);
						}
						
						if (bInEvent)
						{
							if (icalevent == null)
								icalevent = new iCalEvent();
							// Inside an alarm only TRIGGER lines reach the event, which keeps the
							// alarm's other properties out of the event's own lines.
							if (bInAlarm)
							{
								if (String.Compare(ical_line.Name, "TRIGGER", StringComparison.InvariantCultureIgnoreCase) == 0)
									icalevent.ICalLines.Add(ical_line);
							}
							else
								icalevent.ICalLines.Add(ical_line);
						}
						else if (icalevent != null)
						{
							icalevent.InitFromICalLines();
							icalendar.ICalEvents.Add(icalevent);
							icalevent = null;
						}
					}
					// The search starts at cli, so text after the last CRLF is read only when it
					// is a folded continuation line.
					endoflineindex = icalData.IndexOf("\r\n", cli);
				}
			}

			if (icalendar != null)
				icalendar.InitFromICalLines();
			
			return icalendar;
		}
		
		/// <summary>
		/// Values are overwritten only when at least one calendar-level line was collected.
		/// </summary>
		public void InitFromICalLines()
		{
			if (this.ICalLines.Count > 0)
			{
				this._name = iCalLine.GetValueForKey("X-WR-CALNAME", this.ICalLines);
				this._desc = iCalLine.GetValueForKey("X-WR-CALDESC", this.ICalLines);
				this._relcalid = iCalLine.GetValueForKey("X-WR-RELCALID", this.ICalLines);
			}
		}
		/// <summary>
		/// Needs _relcalid and ICalEvents from a parse. If a calendar with this string id exists
		/// for the user, it is updated and its stored events are listed first. Otherwise a new
		/// calendar is created and nothing is deleted.
		/// </summary>
		public void ProcessParsedCalendar(int user_id)
		{
			Calendar calendar = Calendar.Load(user_id, this._relcalid);
			List<Event> eventsCol  = null;
			if (calendar != null)
			{
				calendar.CalendarName = this._name;
				calendar.CalendarDescription = this._desc;
				calendar.CalendarStrID = this._relcalid;
				calendar.Save();
				eventsCol = new List<Event>(calendar.GetEvents());
			}
			else
				calendar = Calendar.Create(user_id, this._name, this._desc, this._relcalid);
				
				
			foreach (iCalEvent icalevent in ICalEvents)
			{
				icalevent.ProcessParsedEvent(calendar.CalendarID);
				if (eventsCol  != null )
				{
					// Stored events are matched to imported UIDs without regard to case. Each UID
					// spares one stored event, and every stored event left over is deleted below.
					Event e = eventsCol.Find(delegate(Event eve) { return String.Compare(eve.EventStrID, icalevent.UID, StringComparison.InvariantCultureIgnoreCase) == 0; });
					if (e != null)
						eventsCol.Remove(e);
				}
			}
			
			if (eventsCol != null)
			{
				foreach (Event e in eventsCol)
					e.Delete();
			}
		}
		
		
		/// <summary>
		/// The first chunk holds 75 minus the offset characters, and each later chunk holds 75
		/// characters after its tab. The step is 78 because the inserted "\r\n\t" adds 3
		/// characters. Example: offset 13 and 150 characters give breaks at 62 and 140, so the
		/// chunks are 62, 75 and 13 characters long.
		/// </summary>
		public static string FoldLine(int nFirstLineOffset, string szLine)
		{
			if (szLine == null)
				return null;

			String szResultLine = szLine;
			const int nWrapLength = 75;

			if (szResultLine.Length + nFirstLineOffset > nWrapLength)
			{
				int nIndex = nWrapLength - nFirstLineOffset;
				while (nIndex < szResultLine.Length)
				{
					szResultLine = szResultLine.Insert(nIndex, "\r\n\t");
					nIndex += 3 + nWrapLength;
				}
			}

			return szResultLine;
		}

		/// <summary>
		/// Only CRLF followed by a tab is removed. ParseICal also accepts a space after the CRLF.
		/// </summary>
		public static string UnfoldLine(string szLine)
		{
			if (szLine == null)
				return null;

			String szResLine = szLine;
			szResLine = szResLine.Replace("\r\n\t", "");

			return szResLine;
		}

		/// <summary>
		/// CRLF is replaced before a lone LF; otherwise "\r\n" would become a bare CR followed by a
		/// literal \n.
		/// </summary>
		public static string JoinByCrlf(string szMultiline)
		{
			if (szMultiline == null)
				return null;

			StringBuilder sb = new StringBuilder(szMultiline);
			sb.Replace("\r\n", "\\n");
			sb.Replace("\n", "\\n");

			return sb.ToString();
		}

		/// <summary>
		/// The literal "\r\n" pair is replaced first so no stray "\r" text is left. Every escaped
		/// newline becomes CRLF, so a lone LF that passes through JoinByCrlf comes back as CRLF.
		/// </summary>
		public static string SplitByCrlf(string szSingle)
		{
			if (szSingle == null)
				return null;

			StringBuilder sb = new StringBuilder(szSingle);
			sb.Replace("\\r\\n", "\r\n");
			sb.Replace("\\n", "\r\n");

			return sb.ToString();
		}

		public static string JoinAndFold(int nFirstLineOffset, string szLine)
		{
			string szJoined = JoinByCrlf(szLine);
			return FoldLine(nFirstLineOffset, szJoined);
		}

		public static string UnfoldAndSplit(string szLine)
		{
			string szUnfolded = UnfoldLine(szLine);
			return SplitByCrlf(szUnfolded);
		}

		/// <summary>
		/// Backslashes are doubled first so the backslashes added for commas and semicolons are not
		/// doubled again. Example: a,b\c becomes a\,b\\c.
		/// </summary>
		public static string EscapeLine(string szLine)
		{
			if (szLine == null)
				return null;

			StringBuilder sb = new StringBuilder(szLine);
			sb.Replace("\\", "\\\\");
			sb.Replace(",", "\\,");
			sb.Replace(";", "\\;");
			return sb.ToString();
		}

		public static string UnescapeLine(string szLine)
		{
			if (szLine == null)
				return null;

			StringBuilder sb = new StringBuilder(szLine);
			sb.Replace("\\\\", "\\");
			sb.Replace("\\,", ",");
			sb.Replace("\\;", ";");
			return sb.ToString();
		}


		public static string UnescapeAndUnfoldAndSplit(string szLine)
		{
			string szUnescaped = UnescapeLine(szLine);
			return UnfoldAndSplit(szUnescaped);
		}

		/// <summary>
		/// Escaping runs before joining, so the backslash of each "\n" added by JoinByCrlf is not
		/// doubled.
		/// </summary>
		public static string EscapeAndJoinAndFold(int nFirstLineOffset, string szLine)
		{
			string szEscaped = EscapeLine(szLine);
			return JoinAndFold(nFirstLineOffset, szEscaped);
		}

		/// <summary>
		/// Applies FindNextExclution excIndex times, starting from dtStart; an excIndex of zero or
		/// less returns dtStart. Example: daily, repeatOrder 2, excIndex 3 gives dtStart plus 6
		/// days.
		/// </summary>
		public static DateTime GetDateTimeOfExclution(int excIndex, DateTime dtStart, RepeatPeriodEnum repeatPeriod, int repeatOrder, int weekNumber, WeekDays weekDays)
		{
			DateTime dt = dtStart;
			for (int i = 1; i <= excIndex; i++)
			{
				dt = FindNextExclution(dt, repeatPeriod, repeatOrder, weekNumber, weekDays);
			}
			return dt;
		}
		
		/// <summary>
		/// Any period other than the four handled here returns dtStart unchanged.
		/// </summary>
		public static DateTime FindNextExclution(DateTime dtStart, RepeatPeriodEnum repeatPeriod, int repeatOrder, int weekNumber, WeekDays weekDays)
		{
			if (repeatPeriod == RepeatPeriodEnum.Daily)
			{
				return dtStart.AddDays(repeatOrder);
			}
			if (repeatPeriod == RepeatPeriodEnum.Weekly)
			{
				if (weekDays == WeekDays.None)
				{
					return dtStart.AddDays(repeatOrder*7);
				}
				else
				{
					// Maps DayOfWeek to the WeekDays flag so it can be compared with the selected
					// set. The loop below walks flags from Monday up to Sunday by shifting left.
					WeekDays currentWeekDay = WeekDays.None;
					switch (dtStart.DayOfWeek)
					{
						case DayOfWeek.Sunday:
							currentWeekDay = WeekDays.Sunday;
							break;
						case DayOfWeek.Monday:
							currentWeekDay = WeekDays.Monday;
							break;
						case DayOfWeek.Tuesday:
							currentWeekDay = WeekDays.Tuesday;
							break;
						case DayOfWeek.Wednesday:
							currentWeekDay = WeekDays.Wednesday;
							break;
						case DayOfWeek.Thursday:
							currentWeekDay = WeekDays.Thursday;
							break;
						case DayOfWeek.Friday:
							currentWeekDay = WeekDays.Friday;
							break;
						case DayOfWeek.Saturday:
							currentWeekDay = WeekDays.Saturday;
							break;
					}

					// weekOffset grows by one for each day after the current one, so it equals the
					// distance to the first selected later day. Example: Tuesday with Mon|Thu
					// selected gives Thursday, at dtStart+2.
					int weekOffset = 1;
					DateTime firstDayOfWeek = DateTime.MinValue; 

					for (WeekDays weekDay = WeekDays.Monday; weekDay <= WeekDays.Sunday; weekDay = (WeekDays)((int)weekDay << 1))
					{
						if ((weekDays & weekDay) > 0)
						{
							if (weekDay <= currentWeekDay)
							{
								// Remembers the earliest selected day at or before today by
								// counting right shifts back from the current flag. Example:
								// Thursday with Monday selected gives offset 3.
								if (firstDayOfWeek == DateTime.MinValue)
								{
									int offset = 0;
									for (WeekDays tweekDayCur = currentWeekDay; tweekDayCur > 0; tweekDayCur = (WeekDays)((int)tweekDayCur >> 1))
									{
										if (tweekDayCur == weekDay)
											break;
										offset++;
									}
									firstDayOfWeek = dtStart.AddDays(-offset);
								}
							}
							else
							{
								return dtStart.AddDays(weekOffset);
							}
						}
						if (weekDay > currentWeekDay)
						{
							weekOffset++;
						}
					}
					// No selected day remains this week, so the result is that earliest selected
					// day moved forward repeatOrder weeks.
					return firstDayOfWeek.AddDays(repeatOrder*7);
				}
			}
			if (repeatPeriod == RepeatPeriodEnum.Monthly)
			{
				if (weekDays == WeekDays.None)
					return dtStart.AddMonths(repeatOrder);

				// Moves repeatOrder months ahead, then counts days from the 1st of that month
				// whose flag is selected and returns the weekNumber-th one. Milliseconds are
				// dropped. If no such day exists, the shifted dtStart is returned.
				dtStart = dtStart.AddMonths(repeatOrder);
				DateTime dt = new DateTime(dtStart.Year, dtStart.Month, 1, dtStart.Hour, dtStart.Minute, dtStart.Second); 
				int nWeekOccur = 0;
				for (int i = 0; i < DateTime.DaysInMonth(dtStart.Year, dtStart.Month); i++)
				{
					WeekDays currentWeekDay = WeekDays.None;
					switch (dt.DayOfWeek)
					{
						case DayOfWeek.Sunday:
							currentWeekDay = WeekDays.Sunday;
							break;
						case DayOfWeek.Monday:
							currentWeekDay = WeekDays.Monday;
							break;
						case DayOfWeek.Tuesday:
							currentWeekDay = WeekDays.Tuesday;
							break;
						case DayOfWeek.Wednesday:
							currentWeekDay = WeekDays.Wednesday;
							break;
						case DayOfWeek.Thursday:
							currentWeekDay = WeekDays.Thursday;
							break;
						case DayOfWeek.Friday:
							currentWeekDay = WeekDays.Friday;
							break;
						case DayOfWeek.Saturday:
							currentWeekDay = WeekDays.Saturday;
							break;
					}
					if ((currentWeekDay & weekDays) > 0)
					{
						nWeekOccur++;
						if (nWeekOccur == weekNumber)
						{
							return dt;
						}
					}
					dt = dt.AddDays(1);
				}
			}
			if (repeatPeriod == RepeatPeriodEnum.Yearly)
			{
				if (weekDays == WeekDays.None)
				{
					// repeatOrder is used as the day of the month here and must be valid for
					// dtStart's month, or the DateTime constructor throws.
					DateTime dt = new DateTime(dtStart.Year, dtStart.Month, repeatOrder, dtStart.Hour, dtStart.Minute, dtStart.Second);
					return dt.AddYears(1);
				}
				else
				{
					// Same month next year. The weekNumber-th selected weekday is found as in the
					// monthly case; otherwise dtStart plus one year is returned.
					dtStart = dtStart.AddYears(1);
					DateTime dt = new DateTime(dtStart.Year, dtStart.Month, 1, dtStart.Hour, dtStart.Minute, dtStart.Second);
					int nWeekOccur = 0;
					for (int i = 0; i < DateTime.DaysInMonth(dtStart.Year, dtStart.Month); i++)
					{
						WeekDays currentWeekDay = WeekDays.None;
						switch (dt.DayOfWeek)
						{
							case DayOfWeek.Sunday:
								currentWeekDay = WeekDays.Sunday;
								break;
							case DayOfWeek.Monday:
								currentWeekDay = WeekDays.Monday;
								break;
							case DayOfWeek.Tuesday:
								currentWeekDay = WeekDays.Tuesday;
								break;
							case DayOfWeek.Wednesday:
								currentWeekDay = WeekDays.Wednesday;
								break;
							case DayOfWeek.Thursday:
								currentWeekDay = WeekDays.Thursday;
								break;
							case DayOfWeek.Friday:
								currentWeekDay = WeekDays.Friday;
								break;
							case DayOfWeek.Saturday:
								currentWeekDay = WeekDays.Saturday;
								break;
						}
						if ((currentWeekDay & weekDays) > 0)
						{
							nWeekOccur++;
							if (nWeekOccur == weekNumber)
							{
								return dt;
							}
						}
						dt = dt.AddDays(1);
					}
				}
			}
			return dtStart;
		}
	}
}
