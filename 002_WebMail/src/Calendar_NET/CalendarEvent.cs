/*
 * Holds one calendar event and, for a repeatable event, expands its rule into SimpleEvent copies
 * for a time window. GetEventsSequence walks forward from the stored start and numbers occurrences
 * from 1, so that excluded_occurences_numbers and repeats_num can refer to them. It keeps those
 * copies that overlap the window. Daily, Weekly and Monthly/Yearly each have their own stepping
 * loop, and Monthly/Yearly has two forms: same day of month, or nth weekday. CompareEvents orders
 * events by start time, then id.
 */
using System;
using System.Collections.Generic;

namespace Calendar_NET
{
	[Serializable]
	public class CalendarEvent
	{
		/// <summary>
		/// Occurrence numbers to skip, counting the stored start as 1. A skipped number still uses
		/// up its slot, so later occurrences keep their numbers.
		/// </summary>
		private List<int> _excluded_occurences_numbers = new List<int>();

		private int _event_id = 0;
		private int _calendar_id = 0;
		/// <summary>
		/// Ticks 0 is DateTime.MinValue.
		/// </summary>
		private DateTime _event_timefrom = new DateTime(0);
		private DateTime _event_timetill = new DateTime(0);
		private bool _event_allday = false;
		private string _event_name = null;
		private string _event_text = null;
		private int _event_priority = 0;
		private CalendarEventType _event_type;
		/// <summary>
		/// Count limit used only when greater than 0. Zero or less means no count limit.
		/// </summary>
		private int _repeats_num = 0;
		/// <summary>
		/// Step size, read as days, weeks, months or years according to repeat_period.
		/// </summary>
		private int _repeat_order = 0;
		private bool _is_repeat_until_limit = false;
		/// <summary>
		/// Checked only when is_repeat_until_limit is true. An occurrence is cut once its start
		/// reaches repeat_until plus one day, so a midnight value lets that whole day through.
		/// </summary>
		private DateTime _repeat_until = new DateTime(0);
		/// <summary>
		/// Used by Monthly/Yearly: -1 repeats on the start's day of month. 0 to 3 pick the first to
		/// fourth matching weekday of the month, and 4 picks the last one.
		/// </summary>
		private int _week_number = 0;
		private bool _excluded = false;
		private CalendarEventRepeatPeriod _repeat_period;
		/// <summary>
		/// Weekday flags. Weekly uses every set flag, but the nth-weekday rule uses only one of
		/// them.
		/// </summary>
		private bool _sun = false;
		private bool _mon = false;
		private bool _tue = false;
		private bool _wed = false;
		private bool _thu = false;
		private bool _fri = false;
		private bool _sat = false;
		private bool _is_deleted = false;
		private int _excluded_occurence = 0;
		/// <summary>
		/// Set on the copies GetEventsSequence makes, to the occurrence's number in its series.
		/// </summary>
		private int _current_occurence = 0;
		private string _color = null;

		#region Properties

		public bool is_repeat_until_limit
		{
			get { return _is_repeat_until_limit; }
			set { _is_repeat_until_limit = value; }
		}

		public string color
		{
			get { return _color; }
			set { _color = value; }
		}
		
		public List<int> excluded_occurences_numbers
		{
			get { return _excluded_occurences_numbers; } 
			set { _excluded_occurences_numbers = value; }
		}

		public bool is_deleted
		{
			get { return _is_deleted; }
			set { _is_deleted = value; }
		}
		
		public int excluded_occurence
		{
			get { return _excluded_occurence; }
			set {_excluded_occurence = value;}
		}

		public int current_occurence
		{
			get { return _current_occurence; }
			set {_current_occurence = value;}
		}
		
		public int event_id
		{
			get { return _event_id; }
			set { _event_id = value; }
		}

		public int calendar_id
		{
			get { return _calendar_id; }
			set { _calendar_id = value; }
		}

		public DateTime event_timefrom
		{
			get { return _event_timefrom; }
			set { _event_timefrom = value; }
		}

		public DateTime event_timetill
		{
			get { return _event_timetill; }
			set { _event_timetill = value; }
		}

		public bool event_allday
		{
			get { return _event_allday; }
			set { _event_allday = value; }
		}

		public string event_name
		{
			get { return _event_name; }
			set { _event_name = value; }
		}

		public string event_text
		{
			get { return _event_text; }
			set { _event_text = value; }
		}

		public int event_priority
		{
			get { return _event_priority; }
			set { _event_priority = value; }
		}

		public bool sun
		{
			get { return _sun; }
			set { _sun = value; }
		}

		public bool mon
		{
			get { return _mon; }
			set { _mon = value; }
		}

		public bool tue
		{
			get { return _tue; }
			set { _tue = value; }
		}

		public bool wed
		{
			get { return _wed; }
			set { _wed = value; }
		}

		public bool thu
		{
			get { return _thu; }
			set { _thu = value; }
		}

		public bool fri
		{
			get { return _fri; }
			set { _fri = value; }
		}

		public bool sat
		{
			get { return _sat; }
			set { _sat = value; }
		}

		public CalendarEventType event_type
		{
			get { return _event_type; }
			set { _event_type = value; }
		}

		public int repeats_num
		{
			get { return _repeats_num; }
			set { _repeats_num = value; }
		}

		public int repeat_order
		{
			get { return _repeat_order; }
			set { _repeat_order = value; }
		}

		public DateTime repeat_until
		{
			get { return _repeat_until; }
			set { _repeat_until = value; }
		}

		public int week_number
		{
			get { return _week_number; }
			set { _week_number = value; }
		}

		public bool excluded
		{
			get { return _excluded; }
			set { _excluded = value; }
		}

		public CalendarEventRepeatPeriod repeat_period
		{
			get { return _repeat_period; }
			set { _repeat_period = value; }
		}
		#endregion

		/// <summary>
		/// Nulls sort before any event. Equal start times fall back to event_id, so two copies of
		/// one series at the same instant compare equal.
		/// </summary>
		public static int CompareEvents(CalendarEvent x, CalendarEvent y)
		{
			if (x == null) {
				if (y == null) {
					return 0;
				}
				return -1;
			}
			else if (y == null) {
				return 1;
			}

			int result;
			result = x.event_timefrom.CompareTo(y.event_timefrom);
			if (result != 0) {
				return result;
			}
			result = x.event_id.CompareTo(y.event_id);
			return result;
		}

		/// <summary>
		/// Returns an empty list for events that are not Repeatable, or when till is before the
		/// stored start. Copies set only id, calendar, name, text, times and occurrence number, so
		/// priority, color and all-day stay at their defaults.
		/// </summary>
		public List<CalendarEvent> GetEventsSequence(DateTime from, DateTime till)
		{
			List<CalendarEvent> events = new List<CalendarEvent>();
			DateTime ev_timefrom = event_timefrom;
			DateTime ev_timetill = event_timetill;
			int occurences_num = 1;
			if (this.event_type != CalendarEventType.Repeatable || till < event_timefrom) {
				return events;
			}
			
			// Occurrence 1 is the stored start itself. It is tested once here, before the
			// period-specific stepping.
			if (!excluded_occurences_numbers.Contains(1))  {
				// Kept if it starts in [from, till), or starts at or before from and has not ended
				// before from. An event ending exactly at from still counts.
				if ((event_timefrom >= from && event_timefrom < till) ||
					(event_timefrom <= from && event_timetill >= from)) {
					events.Add(
						new CalendarEvent() {
							event_id = event_id,
							calendar_id = calendar_id,
							event_name = event_name,
							event_text = event_text,
							event_type = CalendarEventType.SimpleEvent,
							event_timefrom = event_timefrom,
							event_timetill = event_timetill,
							current_occurence = 1
						}
					);
				}
			}

			if (repeat_period == CalendarEventRepeatPeriod.Daily) {
				while (ev_timefrom < till) {
					occurences_num++;
					// Example: start Monday 10:00 with repeat_order 2 gives occurrence 2 on
					// Wednesday 10:00 and occurrence 3 on Friday 10:00.
					ev_timefrom = ev_timefrom.AddDays(repeat_order);
					ev_timetill = ev_timetill.AddDays(repeat_order);
					// Tested before the limits, so an excluded number just continues. The while
					// condition still ends the loop once the start passes till.
					if (excluded_occurences_numbers.Contains(occurences_num)) {
						continue;
					}
					// Starts only grow, so passing till or the count ends the loop rather than
					// skipping.
					if ((repeats_num > 0 && occurences_num > repeats_num) || till < ev_timefrom) {
						break;
					}
					if (is_repeat_until_limit) {
						if (ev_timefrom >= repeat_until.AddDays(1)) {
							break;
						}
					}
					if ((ev_timefrom >= from && ev_timefrom < till) ||
						(ev_timefrom <= from && ev_timetill >= from)) {
						events.Add(
							new CalendarEvent() {
								event_id = event_id,
								calendar_id = calendar_id,
								event_name = event_name,
								event_text = event_text,
								event_type = CalendarEventType.SimpleEvent,
								event_timefrom = ev_timefrom,
								event_timetill = ev_timetill,
								current_occurence = occurences_num
							}
						);
					}
				} // while
				return events;
			} // if

			if (repeat_period == CalendarEventRepeatPeriod.Weekly) {
				// With no weekday chosen, nothing beyond occurrence 1 can match.
				if (!sun && !mon && !tue && !wed && !thu && !fri && !sat) {
					return events;
				}
				do {
					// Walks one day at a time and, on reaching a Sunday, jumps (repeat_order − 1)
					// more weeks, so weeks run Sunday to Saturday. Example: repeat_order 2 and a
					// Wednesday start check Thursday to Saturday, then land on the Sunday two
					// weeks after the start's week.
					ev_timefrom = ev_timefrom.AddDays(1);
					ev_timetill = ev_timetill.AddDays(1);
					if (ev_timefrom.DayOfWeek == DayOfWeek.Sunday) {
						ev_timefrom = ev_timefrom.AddDays((repeat_order - 1) * 7);
						ev_timetill = ev_timetill.AddDays((repeat_order - 1) * 7);
					}

					if (till < ev_timefrom || 
						is_repeat_until_limit && ev_timefrom >= repeat_until.AddDays(1)) {
						break;
					}
					if ((sun && ev_timefrom.DayOfWeek == DayOfWeek.Sunday) ||
						(mon && ev_timefrom.DayOfWeek == DayOfWeek.Monday) ||
						(tue && ev_timefrom.DayOfWeek == DayOfWeek.Tuesday) ||
						(wed && ev_timefrom.DayOfWeek == DayOfWeek.Wednesday) ||
						(thu && ev_timefrom.DayOfWeek == DayOfWeek.Thursday) ||
						(fri && ev_timefrom.DayOfWeek == DayOfWeek.Friday) ||
						(sat && ev_timefrom.DayOfWeek == DayOfWeek.Saturday)) {
						// Only days whose flag is set get a number, excluded ones included.
						occurences_num++;

						if (excluded_occurences_numbers.Contains(occurences_num)) {
							continue;
						}
						if (repeats_num > 0 && occurences_num > repeats_num) {
							break;
						}

						if ((ev_timefrom >= from && ev_timefrom < till) ||
							(ev_timefrom <= from && ev_timetill >= from)) {
							events.Add(
								new CalendarEvent() {
									event_id = event_id,
									calendar_id = calendar_id,
									event_name = event_name,
									event_text = event_text,
									event_type = CalendarEventType.SimpleEvent,
									event_timefrom = ev_timefrom,
									event_timetill = ev_timetill,
									current_occurence = occurences_num
								}
							);
						}
					}
				} while (ev_timefrom < till);
				return events;
			}  // if 

			if (this.repeat_period == CalendarEventRepeatPeriod.Monthly ||
				this.repeat_period == CalendarEventRepeatPeriod.Yearly) {
				if (week_number == -1) {
					for (int i = 1; ev_timefrom < till; i++) {
						if (this.repeat_period == CalendarEventRepeatPeriod.Monthly) {
							// Each step is taken from the stored start, not from the previous
							// step, so a clamped month does not shift later ones.
							ev_timefrom = this.event_timefrom.AddMonths(repeat_order * i);
							ev_timetill = this.event_timetill.AddMonths(repeat_order * i);
						}

						if (this.repeat_period == CalendarEventRepeatPeriod.Yearly) {
							ev_timefrom = this.event_timefrom.AddYears(repeat_order * i);
							ev_timetill = this.event_timetill.AddYears(repeat_order * i);
						}
						
						if (till < ev_timefrom) {
							break;
						}
						
						if (is_repeat_until_limit) {
							if (ev_timefrom >= repeat_until.AddDays(1)) {
								break;
							}
						}
						
						// AddMonths and AddYears clamp to the month's end. For example, Jan 31
						// plus one month gives Feb 28 or 29, and this check skips that month
						// without numbering it.
						if (ev_timefrom.Day == event_timefrom.Day) {
							occurences_num++;
							if (excluded_occurences_numbers.Contains(occurences_num)) {
								continue;
							}
							if (repeats_num > 0 && occurences_num > repeats_num) {
								break;
							}
							if ((ev_timefrom >= from && ev_timefrom < till) ||
								(ev_timefrom <= from && ev_timetill >= from)) {
								events.Add(
									new CalendarEvent() {
										event_id = event_id,
										calendar_id = calendar_id,
										event_name = event_name,
										event_text = event_text,
										event_type = CalendarEventType.SimpleEvent,
										event_timefrom = ev_timefrom,
										event_timetill = ev_timetill,
										current_occurence = occurences_num
									}
								);
							}
						}
					} // for
				} // if

				if (week_number != -1) {
					if (!sun && !mon && !tue && !wed && !thu && !fri && !sat) {
						return events;
					}
					// Later flags overwrite earlier ones, so the last set day in
					// Sunday-to-Saturday order wins.
					DayOfWeek dow = DayOfWeek.Sunday;
					if (sun) {
						dow = DayOfWeek.Sunday;
					}
					if (mon) {
						dow = DayOfWeek.Monday;
					}
					if (tue) {
						dow = DayOfWeek.Tuesday;
					}
					if (wed) {
						dow = DayOfWeek.Wednesday;
					}
					if (thu) {
						dow = DayOfWeek.Thursday;
					}
					if (fri) {
						dow = DayOfWeek.Friday;
					}
					if (sat) {
						dow = DayOfWeek.Saturday;
					}
					
					int i = 0;
					do {
						i++;
						if (this.repeat_period == CalendarEventRepeatPeriod.Monthly) {
							// Monthly starts from the 1st of the month repeat_order*i months after
							// the stored start. Yearly starts from the 1st of the stored start's
							// month, repeat_order*i years later. Both keep the start's time of
							// day.
							ev_timefrom = new DateTime(
								this.event_timefrom.AddMonths(repeat_order * i).Year, 
								this.event_timefrom.AddMonths(repeat_order * i).Month, 
								1, 
								event_timefrom.Hour, 
								event_timefrom.Minute, 
								event_timefrom.Second);
						}
						
						if (this.repeat_period == CalendarEventRepeatPeriod.Yearly) {
							ev_timefrom = new DateTime(
								this.event_timefrom.AddYears(repeat_order * i).Year, 
								this.event_timefrom.Month, 
								1, 
								event_timefrom.Hour, 
								event_timefrom.Minute, 
								event_timefrom.Second);
						}
						// Keeps the original duration for the limit checks.
						ev_timetill = ev_timefrom.Add(event_timetill - event_timefrom);

						if (till < ev_timefrom || 
							is_repeat_until_limit && ev_timefrom >= repeat_until.AddDays(1)) {
							break;
						}

						DateTime current_date = ev_timefrom;
						DateTime last_date = current_date;
						int month = current_date.Month;
						int week_num = 0;
						bool last_week = false;
						// Scans from the 1st until the month changes, counting days that fall on
						// dow. Example: with week_number 1 and dow Tuesday, in a month whose 1st
						// is a Thursday, the Tuesdays are the 6th and 13th, so the 13th is chosen.
						do {
							if (current_date.DayOfWeek == dow) {
								week_num++;
								if (week_number + 1 == week_num && week_number != 4) {
									occurences_num++;
									if (excluded_occurences_numbers.Contains(occurences_num)) {
										// An excluded nth weekday leaves the scan, and nothing is
										// added for this month.
										break;
									}
									if (repeats_num > 0 && occurences_num > repeats_num ||
										is_repeat_until_limit && current_date >= repeat_until.AddDays(1)) {
										// Reaching the count or the end date ends the whole expansion at once.
										return events;
									}
									if ((current_date >= from && current_date < till) || 
										(current_date <= from && current_date.Add(event_timetill - event_timefrom) >= from)) {
										events.Add(
											new CalendarEvent() {
												event_id = event_id,
												calendar_id = calendar_id,
												event_name = event_name,
												event_text = event_text,
												event_type = CalendarEventType.SimpleEvent,
												event_timefrom = current_date,
												event_timetill = current_date.Add(event_timetill - event_timefrom),
												current_occurence = occurences_num
											}
										);
									}
									break;
								} // if
								// After the scan, last_date holds the month's final dow, which the
								// week_number 4 case uses.
								last_week = true;
								last_date = current_date;
							} // if
							current_date = current_date.AddDays(1);
						} while (current_date.Month == month);
					
						// Last-weekday case, handled once the whole month has been scanned.
						if (last_week && week_number == 4) {
							occurences_num++;
							if (excluded_occurences_numbers.Contains(occurences_num)) {
								continue;
							}
							if (repeats_num > 0 && occurences_num > repeats_num ||
								is_repeat_until_limit && last_date >= repeat_until.AddDays(1)) {
								break;
							}
							if ((last_date >= from && last_date < till) || 
								(last_date <= from && last_date.Add(event_timetill - event_timefrom) >= from)) {
								events.Add(
									new CalendarEvent() {
										event_id = event_id,
										calendar_id = calendar_id,
										event_name = event_name,
										event_text = event_text,
										event_type = CalendarEventType.SimpleEvent,
										event_timefrom = last_date,
										event_timetill = last_date.Add(event_timetill - event_timefrom),
										current_occurence = occurences_num
									}
								);
							}
						}
					} while (ev_timefrom < till);
				} // if
				return events;
			} // if
			// Any other repeat_period returns only what the occurrence 1 check added.
			return events;
		}
	}
}
