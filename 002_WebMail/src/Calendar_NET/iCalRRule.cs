/*
 * Turns a recurrence rule value into byte fields and writes them for an event. The constructor
 * stores the line, and InitFromICalLine parses its semicolon-separated KEY=VALUE parts into
 * period, interval, weekday flags, set position, count and end date. ProcessParsedRRule must come
 * after that, since it passes those fields straight to DBHelper.CreateEventRepeats.
 * CalcRepeatUntilDate and CalculateUntilValue derive a last occurrence date from the same fields
 * and a start date.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Calendar_NET
{
	class iCalRRule
	{
		protected RepeatPeriodEnum _repeat_period;
		protected Byte _repeat_order;
		protected Byte _repeat_num;
		protected Byte _week_number;
		/// <summary>
		/// 0 when neither COUNT nor a parsed UNTIL was given, 1 for a count, 2 for an end date.
		/// </summary>
		protected Byte _repeat_end;
		protected Byte _excluded;
		/// <summary>
		/// Weekday flags: 1 when BYDAY lists that day, otherwise 0.
		/// </summary>
		protected Byte _sun;
		protected Byte _mon;
		protected Byte _tue;
		protected Byte _wed;
		protected Byte _thu;
		protected Byte _fri;
		protected Byte _sat;
		/// <summary>
		/// MinValue means no UNTIL was parsed.
		/// </summary>
		protected DateTime _repeat_until = DateTime.MinValue;

		public iCalLine RRuleLine = new iCalLine();
		
		// Constructor
		public iCalRRule(iCalLine rruleLine)
		{
			// Only stores the line; InitFromICalLine does the parsing.
			this.RRuleLine = rruleLine;
		}

		public void InitFromICalLine()
		{
			if (this.RRuleLine != null)
			{
				// Keys are compared case-sensitively here, so only upper-case names are
				// recognised, and Dictionary.Add throws ArgumentException when a key repeats.
				Dictionary<string, string> parameters = new Dictionary<string, string>();
				string strRruleLine = this.RRuleLine.Value;
				// For "FREQ=WEEKLY;INTERVAL=2;BYDAY=MO,WE;COUNT=10" this yields Weekly,
				// _repeat_order 2, _mon and _wed set, _repeat_num 10 and _repeat_end 1.
				string[] strParameters = strRruleLine.Split(new Char[] { ';' });
				foreach (string parameter in strParameters)
				{
					int index = parameter.IndexOf('=');
					if (index > 0)
					{
						string key = parameter.Substring(0, index);
						string value = parameter.Substring(index + 1);
						parameters.Add(key, value);
					}
				}

				if (parameters.Count > 0)
				{
					if (parameters.ContainsKey("BYSETPOS"))
					{
						string weeknum = parameters["BYSETPOS"];
						// TryParse leaves 0 for text outside 0 to 255, such as a negative
						// position, and 0 later reads as no set position.
						Byte.TryParse(weeknum, out _week_number);
					}
					if (parameters.ContainsKey("FREQ"))
					{
						string freq = parameters["FREQ"];
						if (String.Compare(freq, "DAILY", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							_repeat_period = RepeatPeriodEnum.Daily;
						}
						else if (String.Compare(freq, "WEEKLY", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							_repeat_period = RepeatPeriodEnum.Weekly;
						}
						else if (String.Compare(freq, "MONTHLY", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							_repeat_period = RepeatPeriodEnum.Monthly;
						}
						else if (String.Compare(freq, "YEARLY", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							_repeat_period = RepeatPeriodEnum.Yearly;
						}
					}
					if (parameters.ContainsKey("INTERVAL"))
					{
						string interval = parameters["INTERVAL"];
						Byte.TryParse(interval, out _repeat_order);
					}
					if (parameters.ContainsKey("BYDAY"))
					{
						string byday = parameters["BYDAY"];
						string[] byDays = byday.Split(new Char[] { ',' });
						// Entries with a number before the day code match none of these and are
						// ignored.
						foreach (string weekDay in byDays)
						{
							if (String.Compare(weekDay, "SU", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._sun = 1;
							}
							else if (String.Compare(weekDay, "MO", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._mon = 1;
							}
							else if (String.Compare(weekDay, "TU", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._tue = 1;
							}
							else if (String.Compare(weekDay, "WE", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._wed = 1;
							}
							else if (String.Compare(weekDay, "TH", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._thu = 1;
							}
							else if (String.Compare(weekDay, "FR", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._fri = 1;
							}
							else if (String.Compare(weekDay, "SA", StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								this._sat = 1;
							}
						}
					}
					if (parameters.ContainsKey("COUNT"))
					{
						string count = parameters["COUNT"];
						Byte.TryParse(count, out _repeat_num);
					}
					if (parameters.ContainsKey("UNTIL"))
					{
						string until = parameters["UNTIL"];
						// Only the exact UTC form with a time and a trailing Z is accepted; on
						// failure TryParseExact sets the field to MinValue.
						DateTime.TryParseExact(until, "yyyyMMddTHHmmssZ", CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out this._repeat_until);
					}

					// An end date wins over a count when both are present.
					if (this._repeat_until > DateTime.MinValue)
					{
						this._repeat_end = (byte)RepeatEndEnum.EndsByDate;
					}
					else if (this._repeat_num > 0)
					{
						this._repeat_end = (byte)RepeatEndEnum.EndsAfterNIterations;
					}
				}
			}
		}
		/// <summary>
		/// Uses UNTIL if set, else COUNT; with neither, the series is open and MaxValue is
		/// returned. Monthly and yearly counts leave dtstart unchanged.
		/// </summary>
		private static DateTime CalcRepeatUntilDate(DateTime dtstart, iCalRRule rrule)
		{
			//repeat_until, repeat_num, repeat_period, repeat_order
			DateTime repeat_until_day = dtstart;

			if (rrule._repeat_until > DateTime.MinValue)
			{
				repeat_until_day = rrule._repeat_until;
			}
			else if (rrule._repeat_num > 0)
			{
				switch (rrule._repeat_period)
				{
					case RepeatPeriodEnum.Daily:
						repeat_until_day = dtstart.AddDays((rrule._repeat_num - 1) * ((rrule._repeat_order > 0) ? rrule._repeat_order : 1));
						break;
					case RepeatPeriodEnum.Weekly:
						{
							// Adds count minus one times 7 times the interval (at least 1). For
							// count 3 from a Monday that is 14 days. With Wednesday and Friday
							// flagged, the loop keeps the last flagged day from that weekday on,
							// which is Friday, so 4 more days are added.
							int repNumInWeekSum = (rrule._repeat_num - 1) * (7 * ((rrule._repeat_order > 0) ? rrule._repeat_order : 1));
							repeat_until_day = dtstart.AddDays(repNumInWeekSum);
							DayOfWeek day = DayOfWeek.Sunday;

							for (int i = (int)repeat_until_day.DayOfWeek; i < 7; i++)
							{
								switch (i)
								{
									case 1:
										if (rrule._mon > 0) day = DayOfWeek.Monday;
										break;
									case 2:
										if (rrule._tue > 0) day = DayOfWeek.Tuesday;
										break;
									case 3:
										if (rrule._wed > 0) day = DayOfWeek.Wednesday;
										break;
									case 4:
										if (rrule._thu > 0) day = DayOfWeek.Thursday;
										break;
									case 5:
										if (rrule._fri > 0) day = DayOfWeek.Friday;
										break;
									case 6:
										if (rrule._sat > 0) day = DayOfWeek.Saturday;
										break;
								}
							}

							// The loop never picks Sunday, so Sunday also stands for no flag and
							// leaves the date where it is.
							if (day > DayOfWeek.Sunday)
							{
								repeat_until_day = repeat_until_day.AddDays((int)day - (int)repeat_until_day.DayOfWeek);
							}

							break;
						}
					case RepeatPeriodEnum.Monthly:
					case RepeatPeriodEnum.Yearly:
						break;
				}
			}
			else
			{
				repeat_until_day = (DateTime.MaxValue);
			}
			return repeat_until_day;
		}

		/// <summary>
		/// Counts from the first occurrence and does not look at UNTIL.
		/// </summary>
		private static DateTime CalculateUntilValue(DateTime dtstart, iCalRRule rrule)
		{
			DateTime res = dtstart;
			DateTime repeat_until_day = res;

			int repeat_num = rrule._repeat_num;
			int repeat_order = rrule._repeat_order;

			repeat_num = (repeat_num == 0)? 1: repeat_num;
			repeat_order = (repeat_order == 0)? 1: repeat_order;
			// Equals (count - 1) * interval: count 5 and interval 2 give 8.
			int delta = (repeat_num + ((repeat_num - 1) * (repeat_order - 1)) - 1);

			if (rrule._repeat_period == RepeatPeriodEnum.Daily)
			{
				repeat_until_day = res.AddDays(delta);
			}
			else if (rrule._repeat_period == RepeatPeriodEnum.Weekly)
			{
				int startDayOfWeek = (int)res.DayOfWeek;

				// Index 0 is Sunday, matching DayOfWeek, so weekDaysList holds the flagged day
				// numbers in ascending order.
				byte[] weekDays = new byte[] { rrule._sun, rrule._mon, rrule._tue, rrule._wed, rrule._thu, rrule._fri, rrule._sat };
				List<byte> weekDaysList = new List<byte>();
				for (byte x = 0; x < weekDays.Length; x++)
				{
					if (weekDays[x] == 1) weekDaysList.Add(x);
				}

				int ind = -1;
				for (int i = 0; i < weekDaysList.Count; i++)
					if (startDayOfWeek == weekDaysList[i])
					{
						ind = i;
						break;
					}
				// A start on a day that is not flagged is the first occurrence: the walk goes on
				// from the next flagged day (in the week the interval names after Saturday), with
				// one occurrence fewer.
				if (ind < 0 && weekDaysList.Count > 0 && repeat_num > 1)
				{
					ind = weekDaysList.FindIndex(day => day > startDayOfWeek);
					res = res.AddDays((ind < 0) ? 7 * repeat_order - startDayOfWeek + weekDaysList[0] : weekDaysList[ind] - startDayOfWeek);
					ind = Math.Max(ind, 0);
					repeat_num--;
				}

				int lenSum = 0;
				if (weekDaysList.Count > 1 && repeat_num > 1)
				{
					int num = 1;
					// Adds the gap to the next flagged day and wraps past Saturday into the week
					// the interval names. Flags Mon, Wed and Fri from a Monday with count 4 give
					// 2 + 2 + 3 = 7 days, the fourth occurrence.
					do
					{
						if (ind + 1 < weekDaysList.Count)
						{
							lenSum += weekDaysList[ind + 1] - weekDaysList[ind];
							ind++;
						}
						else
						{
							lenSum += 7 * repeat_order - weekDaysList[ind] + weekDaysList[0];
							ind = 0;
						}
						num++;
					} while (num < repeat_num);
				}
				else
				{
					// With one flagged day or none, or a count of 1, whole weeks are added.
					lenSum = 7 * repeat_order * (repeat_num - 1);
				}

				repeat_until_day = res.AddDays(lenSum);
			}
			else if (rrule._repeat_period == RepeatPeriodEnum.Monthly || rrule._repeat_period == RepeatPeriodEnum.Yearly)
			{
				if (rrule._week_number > 0)
				{
					if (rrule._repeat_period == RepeatPeriodEnum.Monthly)
					{
						res = res.AddMonths(delta);
					}
					else
					{
						res = res.AddYears(delta);
					}
					// If no day is flagged, dayOfWeek ends at 7, which getDayInMonth treats like
					// 0, Sunday.
					byte[] weekDays = new byte[] { rrule._sun, rrule._mon, rrule._tue, rrule._wed, rrule._thu, rrule._fri, rrule._sat };
					int dayOfWeek = 0;
					for (dayOfWeek = 0; dayOfWeek < weekDays.Length; dayOfWeek++)
						if (weekDays[dayOfWeek] == 1) break;
					repeat_until_day = getDayInMonth(res, rrule._week_number, dayOfWeek);
				}
				else
				{
					#region check if in 1st, 2nd or 3rd case:
					// 1) simple simple day-count (nothing special) add Y, M or D:

					// 2) asc: 31 dec event; plus  add 1, 2, 4M or 1Y
					//     apr 30-MAY 31-jun 30-jul 31-aug-30-sep 31-oct 30-nov 31 dec

					// 3) desc: 30TH event, desc:. 1M 2M4M
					//    apr 30-MAY 31-jun 30-jul 31-aug-30-sep 31-oct 30-nov 31 dec 30
					//   oct 30

					// 3b) ! FEB-MAR 31DAY -1M -> 28-02 -> 31-03
					// 3c) MAR31-FEB28/29-JAN 31-DEC 30 -1Y => Y cannot be '29FEB'->should be '28FEB'
					//	                           31 MAR  Y        31 DEC
					#endregion check end

					int yeardelta, monthdelta;
					if (rrule._repeat_period == RepeatPeriodEnum.Monthly)
					{
						yeardelta = 0; monthdelta = 1;
					}
					else
					{
						yeardelta = 1; monthdelta = 0;
					}
					int day = res.Day;
					// The step below is the interval, in months or years. AddMonths and
					// AddYears clamp to the last valid day, so a step that lands in a shorter
					// month is not counted. Starting on the 31st and stepping one month, a 30-day
					// month gives the 30th and is skipped. The result is the date of the last
					// counted step.
					if (day == 29 || day == 30 || day == 31) // processing 2 of 3 above cases
					{
						int countEventsAdded = 0;
						int j = 0;
						while (countEventsAdded < repeat_num) // as many times as repeat_num
						{
							repeat_until_day = res.AddYears(repeat_order * j * yeardelta)
								.AddMonths(repeat_order * j * monthdelta);
							if (repeat_until_day.Day == day)
							{
								countEventsAdded++;
							}
							j++;
						}
					}
					else
					{
						// Adds delta months or delta years; only one of the two multipliers is
						// non-zero.
						repeat_until_day = res.AddYears(delta * yeardelta).AddMonths(delta * monthdelta);
					}
				}
			}
			return repeat_until_day;
		}
		/// <summary>
		/// Get the "week_number" day in the specified month. If it's not available - the closest before day is calculated.
		/// </summary>
		/// <param name="date">Month and Year of the required date.</param>
		/// <param name="week_number">Week number in the month.</param>
		/// <param name="week_day">Day of week.</param>
		private static DateTime getDayInMonth(DateTime date, int week_number, int week_day)
		{
			// Maps to Monday 1 through Sunday 7, the same numbering used for the first or last day
			// below.
			week_day = (week_day == 0) ? 7 : week_day; // week_day - the real day. Not code. monday - 1 code -1
			int daysToAdd = 0;
			int newDateWeekDay = 0;
			DateTime newDate = DateTime.MinValue;
			// Position 4 takes the last day of the month and steps back to the wanted weekday: if
			// the last day is a Wednesday and Friday is wanted, the day moves back by 2 - 7 = -5.
			if (week_number == 4)
			{
				newDate = new DateTime(date.Year, date.Month, 1).AddMonths(1).AddDays(-1);
				newDateWeekDay = (int)newDate.DayOfWeek;  //code - DayOfWeek returns code count: from 0 (sunday)
				newDateWeekDay = (newDateWeekDay == 0) ? 7 : newDateWeekDay;
				if (newDateWeekDay < week_day)
					daysToAdd = -7;
				else
					daysToAdd = 0;
			}
			else
			{
				newDate = new DateTime(date.Year, date.Month, 1);
				newDateWeekDay = (int)newDate.DayOfWeek;
				newDateWeekDay = (newDateWeekDay == 0) ? 7 : newDateWeekDay;
				// Counts from the first of the month. With week_number 1, Tuesday wanted and a
				// month that starts on a Monday, the day is 1 + 2 - 1 + 0 = 2.
				if (newDateWeekDay <= week_day)
					daysToAdd = 7 * (week_number - 1);
				else
					daysToAdd = 7 * week_number;
			}

			// Keeps hour and minute from date and sets seconds to zero.
			newDate = new DateTime(newDate.Year, newDate.Month, newDate.Day + week_day - newDateWeekDay + daysToAdd,
				date.Hour, date.Minute, 0);
			return newDate;
		}
		/// <summary>
		/// Put the repeat rules in the database.
		/// </summary>
		/// <param name="event_id">ID of the event the RepeatRule processes. It must be in the db.</param>
		public void ProcessParsedRRule(int event_id)
		{
			// Run after InitFromICalLine, since otherwise every field still holds its default. The
			// arguments go to CreateEventRepeats in this fixed order.
			DBHelper dbh = new DBHelper();
			dbh.CreateEventRepeats(event_id, this._repeat_period, this._repeat_order, this._repeat_num,
				this._repeat_until, this._week_number, this._repeat_end, this._excluded, this._sun, this._mon,
				this._tue, this._wed, this._thu, this._fri, this._sat);
		}
	}
}
