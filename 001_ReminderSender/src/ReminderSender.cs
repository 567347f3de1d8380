/*
 * Sends reminder emails for calendar events during one scheduler pass. Run reads the time of the
 * previous pass from the database and builds a window that ends one run interval from now. For
 * each pending reminder it works out the user's time-zone offset and the reminder moment; for
 * repeating events it uses GetRepeatEventOccurence and the stored exclusions. Each reminder inside
 * the window gets a localized subject, an HTML body and a plain-text body, and is sent from the
 * user's default account to that same address. The constructor must run first, because it fills
 * the shared day, month and style tables that the formatting methods index.
 */
using System;
using System.Text;
using System.Data;
using WebMail;
using Calendar_NET;
using MailBee;
using MailBee.Mime;
using WebMail.Constants;
using System.Collections;
using System.Globalization;
using System.IO;

namespace ReminderSender
{
	class ReminderSender
	{
		/// <summary>
		/// Its values 0 to 3 are compared with the integer repeat_period column in
		/// GetRepeatEventOccurence.
		/// </summary>
		enum Periods
		{
			Day,
			Week,
			Month,
			Year
		}

		/// <summary>
		/// Maps each DayOfWeek to its localized full day name; the subject and both bodies index it
		/// with date.DayOfWeek.
		/// </summary>
		static Hashtable _weekDays;
		/// <summary>
		/// Holds the localized short month names in calendar order, indexed with date.Month - 1, so
		/// January is index 0.
		/// </summary>
		static string[] _months;
		WebmailResourceManager _res;
		string _dataFolder;
		/// <summary>
		/// Holds 15 inline CSS styles for the HTML reminder box, indexed with calendarColor - 1, so
		/// stored colours must be 1 to 15.
		/// </summary>
		static string[] _calendarStyles;
		/// <summary>
		/// Sets the length of the look-ahead window that Run adds to the current UTC time.
		/// </summary>
		int _cronRunStepInSec;

		/// <summary>
		/// Stores the data folder, including in the shared WebMail settings, and loads the language
		/// resources from its "langs" subfolder. The static tables are rebuilt on every
		/// construction.
		/// </summary>
		public ReminderSender(string dataFolder, int cronRunStepInSec)
		{
			_dataFolder = dataFolder;
			WebMail.Settings.DataFolder = dataFolder;
			_cronRunStepInSec = cronRunStepInSec;
			_res = new WebmailResourceManager(Path.Combine(dataFolder, "langs"));

			_weekDays = new Hashtable();
			_weekDays.Add(DayOfWeek.Sunday, _res.GetString("FullDaySunday"));
			_weekDays.Add(DayOfWeek.Monday, _res.GetString("FullDayMonday"));
			_weekDays.Add(DayOfWeek.Tuesday, _res.GetString("FullDayTuesday"));
			_weekDays.Add(DayOfWeek.Wednesday, _res.GetString("FullDayWednesday"));
			_weekDays.Add(DayOfWeek.Thursday, _res.GetString("FullDayThursday"));
			_weekDays.Add(DayOfWeek.Friday, _res.GetString("FullDayFriday"));
			_weekDays.Add(DayOfWeek.Saturday, _res.GetString("FullDaySaturday"));


			_months = new string[12] {
            	_res.GetString("ShortMonthJanuary"),
            	_res.GetString("ShortMonthFebruary"),
            	_res.GetString("ShortMonthMarch"),
            	_res.GetString("ShortMonthApril"),
            	_res.GetString("ShortMonthMay"),
            	_res.GetString("ShortMonthJune"),
            	_res.GetString("ShortMonthJuly"),
            	_res.GetString("ShortMonthAugust"),
            	_res.GetString("ShortMonthSeptember"),
            	_res.GetString("ShortMonthOctober"),
            	_res.GetString("ShortMonthNovember"),
            	_res.GetString("ShortMonthDecember") };


			_calendarStyles = new string[15]{
				"border: 1px #ef9554 solid; background:#ffb178;",
				"border: 1px #f58787 solid; background:#ff9797;",
				"border: 1px #6fd0ce solid; background:#85e5e5;",
				"border: 1px #90bbe0 solid; background:#a6d1f6;",
				"border: 1px #baa2f3 solid; background:#cfbbff;",
				"border: 1px #f68bcd solid; background:#ffa9de;",
				"border: 1px #d987da solid; background:#f1a0f2;",
				"border: 1px #27eb9f solid; background:#4affb8;",
				"border: 1px #9f9fff solid; background:#babaff;",
				"border: 1px #5cc9c9 solid; background:#75e2e1;",
				"border: 1px #76cb76 solid; background:#8fe48f;",
				"border: 1px #aec9c9 solid; background:#aec9c9;",
				"border: 1px #b5b447 solid; background:#cecd60;",
				"border: 1px #c29d9c solid; background:#dab6b5;",
				"border: 1px #bbbbbb solid; background:#dddddd;"
			};
		}

		/// <summary>
		/// Handles the pending reminders in one pass: the window runs from the stored previous run
		/// time to UtcNow plus the interval. The cron-run record is written only after a successful
		/// send, so if nothing is sent, the next pass starts from the same lower bound again.
		/// </summary>
		public void Run()
		{
			TimeZones timeZones = new TimeZones();
			
			DBHelper helper = new DBHelper(_dataFolder);

			DateTime reminderLow;
			// A NullReferenceException while reading the last run time is reported as a database
			// problem and ends the pass before any reminder is examined.
			try
			{
				reminderLow = helper.GetCronRun();
			}
			catch (NullReferenceException e)
			{
				Console.WriteLine("DataBase exception");
				Console.WriteLine(e.StackTrace);
				return;
			}

			// Tracks the latest reminder time that was sent, which becomes the stored lower bound
			// for the next pass.
			DateTime cronRunLog = reminderLow;

			DateTime reminderHigh = DateTime.UtcNow.AddSeconds(_cronRunStepInSec);
			TimeZone curZone = TimeZone.CurrentTimeZone;

			// While local time is in daylight saving time, the upper bound moves one more hour
			// ahead.
			if (curZone.IsDaylightSavingTime(DateTime.Now)) reminderHigh = reminderHigh.AddHours(1);

			// The window for repeating events is shrunk by one millisecond at each end, which
			// makes its inclusive comparisons act like the strict comparisons used for one-time
			// events.
			DateTime intervalStart = reminderLow.AddMilliseconds(1);
			DateTime intervalEnd = reminderHigh.AddMilliseconds(-1);

			Console.WriteLine("DateTime.Now=" + DateTime.UtcNow.ToString());

			Console.WriteLine("Preparing");
			Console.WriteLine("reminderLow\t=" + reminderLow.ToString());
			Console.WriteLine("reminderHigh\t=" + reminderHigh.ToString());

			DataTable pendingReminders = helper.SelectPendingCronReminders();

			foreach (DataRow item in pendingReminders.Rows)
			{
				int currentUserId = Convert.ToInt32(item["user_id"]);

				int offsetSeconds = 0;

				string offset = string.Empty;
				DataTable usersData = helper.Select("acal_users_data", "user_id", currentUserId.ToString());
				// The user's own time zone is used only when a row exists, its timezone column is
				// not empty and the TimeZones table knows that id.
				if (usersData.Rows.Count > 0 && usersData.Rows[0]["timezone"].ToString() != string.Empty && timeZones[int.Parse(usersData.Rows[0]["timezone"].ToString())]!=null)
				{
					int timezone = int.Parse(usersData.Rows[0]["timezone"].ToString());
				    if (timeZones[timezone] != null)
					{
						offset = timeZones[timezone].Offset;
						// An offset such as "+05:30" has two parts; after the '+' is trimmed it
						// parses to 19800 seconds. An offset with no ':' counts as zero.
						string[] offsetParts = offset.Split(':');
						if (offsetParts.Length > 1)
							offsetSeconds = (int)TimeSpan.Parse(offset.TrimStart('+'), CultureInfo.InvariantCulture).TotalSeconds;
						else offsetSeconds = 0;
					}
				}

				// The site's default time zone is used only when no user offset string was found.
				// A user zone whose offset has no ':' still counts as found, so its offset stays
				// at zero.
				if (offset == string.Empty)
				{
					WebMail.Settings settings = helper.GetSettings();
					offset = timeZones[settings.Common.DefaultTimeZone].Offset;
					string[] offsetParts = offset.Split(':');
					if (offsetParts.Length > 1)
						offsetSeconds = (int)TimeSpan.Parse(offset.TrimStart('+'), CultureInfo.InvariantCulture).TotalSeconds;
					else offsetSeconds = 0;
				}
			    

				string eventName = Utils.ConvertFromDBString(null, item["event_name"].ToString());
				string eventText = Utils.ConvertFromDBString(null, item["event_text"].ToString());

				DateTime eventTimeFrom = Convert.ToDateTime(item["event_timefrom"]);

				bool needSendNotification = false;
				// The reminder fires remind_offset seconds before the event starts; for example,
				// an event at 10:00 with remind_offset 900 gives 09:45.
				DateTime reminderTime = eventTimeFrom.AddSeconds(-(int.Parse(item["remind_offset"].ToString())));

				Console.WriteLine(reminderTime.ToString());

				

				if (Convert.ToBoolean(item["event_repeats"]))
				{
					DataTable repeat = helper.SelectRepeatEvent(item["event_id"].ToString());
					// A repeating event is skipped unless exactly one repeat rule row exists for
					// it.
					if (repeat.Rows.Count != 1)
						continue;

					DataRow repeatItem = repeat.Rows[0];

					DataTable exclusions = helper.SelectExclusion(Convert.ToInt32(item["event_id"]));

					int remindOffset = Convert.ToInt32(item["remind_offset"]);
					if (GetRepeatEventOccurence(item, repeatItem, intervalStart, intervalEnd, remindOffset, ref reminderTime, ref eventTimeFrom, exclusions)) needSendNotification = true;
					
					// Each non-deleted exclusion whose own reminder time lies in the window
					// replaces the time, name and text found so far; if several match, the last
					// one wins.
					foreach (DataRow exclusion in exclusions.Rows)
					{
						DateTime timeFromExclusion = Convert.ToDateTime(exclusion["event_timefrom"]).AddSeconds(-remindOffset);
						if (!Convert.ToBoolean(exclusion["is_deleted"]) && intervalStart <= timeFromExclusion && timeFromExclusion <= intervalEnd)
						{
							reminderTime = timeFromExclusion;
							eventTimeFrom = Convert.ToDateTime(exclusion["event_timefrom"]);
							needSendNotification = true;
							eventName = Utils.ConvertFromDBString(null, exclusion["event_name"].ToString());
							eventText = Utils.ConvertFromDBString(null, exclusion["event_text"].ToString());
						}
					}

				}
				else
				{
					Console.WriteLine("one time event");
					// One-time events use strict bounds against the raw low and high window
					// values.
					if (reminderLow < reminderTime && reminderTime < reminderHigh)
					{
						needSendNotification = true;
						Console.WriteLine("will send notification");
					}


				}
			 
				if (!needSendNotification)
					continue;

				Console.WriteLine("reminderLow\t=" + reminderLow.ToString());
				Console.WriteLine("reminderTime\t=" + reminderTime.ToString());
				Console.WriteLine("reminderHigh\t=" + reminderHigh.ToString());

				Console.WriteLine("Now()\t\t=" + DateTime.Now.AddSeconds(- offsetSeconds));

				Console.WriteLine("proceeding to send notification");

			
				

				// Only a later reminder time moves cronRunLog forward, so it keeps the maximum
				// across the reminders sent in this pass.
				if (reminderTime > cronRunLog) cronRunLog = reminderTime;

				int accountId = helper.SelectFirstDefaultAccountId(currentUserId);
				// Users without a default account (id -1) are skipped, and nothing is recorded for
				// them.
				if (accountId == -1) continue;

				// Converts the stored event start to the user's zone for display; an offset of
				// 19800 turns 04:30 into 10:00.
				DateTime date = eventTimeFrom.AddSeconds(offsetSeconds);

				Console.WriteLine( "sending for date " + eventTimeFrom.ToString());
				
				Account account = Account.GetAccount(accountId, currentUserId, _dataFolder);

				string reminderUrl = string.Empty;
				DataTable userData = helper.Select("acal_users_data", "user_id", currentUserId.ToString());
				if (userData.Rows.Count > 0)
				{
					reminderUrl = userData.Rows[0]["reminders_web_url"].ToString();
				}

				DataTable eventsList = helper.SelectAppointedEventsIdsForUserId(currentUserId);
				int eventId = Convert.ToInt32(item["event_id"]);
				string calendarName=item["calendar_name"].ToString();
				int calendarColor=Convert.ToInt32(item["calendar_color"]);
				// If the event is in the user's appointed-events list, the name and colour of the
				// user's first calendar replace the event's own calendar values.
				foreach (DataRow row in eventsList.Rows)
				{
					if (eventId == Convert.ToInt32(row["id_event"]))
					{
						DataTable currentCalendar = helper.SelectCalendarsDTByUserId(currentUserId.ToString());
						if (currentCalendar.Rows.Count > 0) 
						{
							calendarName = currentCalendar.Rows[0]["calendar_name"].ToString();
							calendarColor = Convert.ToInt32(currentCalendar.Rows[0]["calendar_color"]);
							break;
						}
					}
				}

				string body = CreateReminderHtmlBody(account.Email, eventName, date, calendarName, eventText, reminderUrl,calendarColor);

				string body_txt = CreateReminderTextBody(account.Email, eventName, date, calendarName, eventText, reminderUrl);

				// The subject reads as event, name, the localized "begins" phrase, weekday, day,
				// short month and a zero-padded time, for example 09:05.
				string subject = string.Format("{0} {1} {2}{3}, {4} {5} {6:D2}:{7:D2}", _res.GetString("Event"), eventName, _res.GetString("ReminderEventBegin"), _weekDays[date.DayOfWeek].ToString(), date.Day, _months[date.Month - 1], date.Hour, date.Minute);

				if (SendReminderMessage(account, subject, body, body_txt))
				{
					// Only one-time reminders are marked as sent. Repeating ones stay pending so
					// that later occurrences are found on future passes.
					if (!Convert.ToBoolean(item["event_repeats"]))
						helper.MarkReminderSent(item["id_reminder"].ToString());
					helper.SaveCronRun(DateTime.UtcNow, cronRunLog);
					// Keeps only the two latest cron run log entries.
					helper.TrimCronRunLog(2); //keep only two latest cron run logs
				}
			}
		}

		/// <summary>
		/// Fills a fixed HTML template. Event, calendar, URL and email values are HTML-encoded,
		/// while the localized strings are inserted as they are.
		/// </summary>
		private string CreateReminderHtmlBody(string accountEmail, string eventName, DateTime date, string calendarName, string eventText, string reminderUrl,int calendarColor)
		{
			string reminderEventBegin = _res.GetString("ReminderEventBegin");
			// Capitalizes the first letter of the "begins" phrase, because here it starts a line
			// instead of following the event name.
			reminderEventBegin = char.ToUpper(reminderEventBegin[0]) + reminderEventBegin.Substring(1);


			string format = "<div style='padding: 10px; font-size: 12px; text-align: center;'>\r\n\t\t\t\t\t\t\t" +
							"<div style='{0} margin: auto; padding: 15px; width: 370px;'>\r\n\t\t\t\t\t\t        " +
					        "<h2 style='margin: 5px; font-size: 18px; line-height: 1.4;'>{1}</h2>\r\n\t\t\t\t\t\t        " +
					        "<span>{2}{3}, {4} {5} {6:D2}:{7:D2}</span>\r\n\t\t\t\t\t\t        " +
					        "<br/>\r\n\t\t\t\t\t\t        " +
					        "<span>{8}: {9}</span>\r\n\t\t\t\t\t\t        " +
					        "<br/>\r\n\t\t\t\t\t\t        " +
					        "<br/>\r\n\t\t\t\t\t\t        " +
					        "<span>{10}</span>\r\n\t\t\t\t\t\t        " +
					        "<br/>\r\n\t\t\t\t\t\t        " +
					        "<br/>{11}</div>\r\n\t\t\t\t\t\t    " +
						    "<p style='color:#667766;'>{12}</p>\r\n\t\t\t\t\t\t\t" +
							"</div>";




			// Argument positions match the template placeholders: style {0}, name {1}, date parts
			// {2} to {7}, calendar {8} and {9}, text {10}, link {11} and explanation {12}.
			object[] args = new object[]
            	{
            		_calendarStyles[calendarColor-1],
            		HtmlEncode(eventName),
            		reminderEventBegin,
            		_weekDays[date.DayOfWeek].ToString(),
                    date.Day,
                    _months[date.Month - 1],
            		date.Hour,
            		date.Minute,
            		_res.GetString("Calendar"),
            		HtmlEncode(calendarName),
            		HtmlEncode(eventText),
            		reminderUrl != string.Empty ? string.Format("<a href='{0}webmail.aspx?start=4'>{1}</a>", HtmlEncode(reminderUrl), _res.GetString("ReminderOpenCalendar")) : string.Empty,
            		_res.GetString("ReminderEmailExplanation").Replace("%EMAIL%", string.Format("<a href='mailto:{0}'>{0}</a>", HtmlEncode(accountEmail))).Replace("%CALENDAR_NAME%", HtmlEncode(calendarName))
            	};

			return string.Format(format, args);
		}

		/// <summary>
		/// Escapes the five characters that are special in HTML text and quoted attributes; for
		/// example, "a&lt;b" becomes "a&amp;lt;b". Single quotes matter here because the template's
		/// attributes use them. Null or empty input is returned unchanged.
		/// </summary>
		private static string HtmlEncode(string value)
		{
			if (string.IsNullOrEmpty(value)) return value;
			StringBuilder sb = new StringBuilder(value.Length);
			foreach (char c in value)
			{
				switch (c)
				{
					case '<': sb.Append("&lt;"); break;
					case '>': sb.Append("&gt;"); break;
					case '&': sb.Append("&amp;"); break;
					case '"': sb.Append("&quot;"); break;
					case '\'': sb.Append("&#39;"); break;
					default: sb.Append(c); break;
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// Builds the plain-text body with the same fields as the HTML version, unencoded, and with
		/// the link written as "label ( url )".
		/// </summary>
		private string CreateReminderTextBody(string accountEmail, string eventName, DateTime date, string calendarName, string eventText, string reminderUrl)
		{
			string reminderEventBegin = _res.GetString("ReminderEventBegin");
			reminderEventBegin = char.ToUpper(reminderEventBegin[0]) + reminderEventBegin.Substring(1);


			string format = "{0}\r\n\r\n{1}{2}, {3} {4} {5:D2}:{6:D2}\r\n\r\n{7}: {8} {9} {10}\r\n\r\n{11}";

			object[] args = new object[]
            	{
            		eventName,
            		reminderEventBegin,
            		_weekDays[date.DayOfWeek].ToString(),
                    date.Day,
                    _months[date.Month - 1],
            		date.Hour,
            		date.Minute,
            		_res.GetString("Calendar"),
            		calendarName,
            		eventText,
					reminderUrl != string.Empty ? string.Format("{1} ( {0}webmail.aspx?start=4 )", reminderUrl, _res.GetString("ReminderOpenCalendar")) : string.Empty,
            		_res.GetString("ReminderEmailExplanation").Replace("%EMAIL%", "mailto:" + accountEmail).Replace("%CALENDAR_NAME%", calendarName)
            	};

			return string.Format(format, args);
		}

		/// <summary>
		/// Sends the message to the account's own address. It reports false only for a
		/// MailBeeException; any other exception is thrown on to Run.
		/// </summary>
		private bool SendReminderMessage(Account account, string subject, string html, string text)
		{
			WebMailMessage message = CreateReminderMessage(account, account.Email, subject, html, text);
			
			try
			{
				Smtp.SendMail(account, message, _dataFolder);
			}
			catch (MailBeeException e)
			{
				Console.WriteLine(e.StackTrace);
				return false;
			}
			return true;
		}

		/// <summary>
		/// Wraps a MailBee message in a WebMailMessage for the account. Either body is set only
		/// when it is not null, and UTF-8 is set before Init.
		/// </summary>
		private WebMailMessage CreateReminderMessage(Account account, string to, string subject, string html, string text)
		{
			MailMessage msg = new MailMessage();
			msg.From.AsString = account.Email;
			msg.To.AsString = to;
			msg.Subject = subject;

			if (html != null) msg.BodyHtmlText = html;
			if (text != null) msg.BodyPlainText = text;

			WebMailMessage message = new WebMailMessage(account, _dataFolder);

			msg.Charset = "utf-8";
			message.Init(msg, false, null);

			return message;
		}

		/// <summary>
		/// Walks the occurrences of a repeating event from its first reminder time until one falls
		/// in [intervalFrom, endDate] and is not excluded. It passes that reminder time and event
		/// start out through the ref arguments and returns true, or returns false once the walk
		/// passes endDate.
		/// </summary>
		private bool GetRepeatEventOccurence(DataRow eventDataRow, DataRow repeatDataRow, DateTime intervalFrom, DateTime intervalEnd, int offset, ref DateTime reminderTime, ref DateTime eventStartTime, DataTable exclusions)
		{
			DateTime currentEventDate = Convert.ToDateTime(eventDataRow["event_timefrom"]);
			DateTime startDate = currentEventDate.AddSeconds(-offset);
			DateTime firstStartDate = startDate;

			bool repeatEnd = Convert.ToBoolean(repeatDataRow["repeat_end"]);
			int repeatOrder = Convert.ToInt32(repeatDataRow["repeat_order"]);
			int repeatPeriod = Convert.ToInt32(repeatDataRow["repeat_period"]);
			DateTime endDate;

			// An open-ended rule is checked up to the window end. Otherwise the rule runs up to
			// repeat_until, at the reminder's time of day, but never past the window end.
			if (repeatEnd == false)
				endDate = intervalEnd;
			else
			{
				endDate = Convert.ToDateTime(repeatDataRow["repeat_until"]);
				endDate = new DateTime(endDate.Year, endDate.Month, endDate.Day, startDate.Hour, startDate.Minute, startDate.Second);
				if (endDate > intervalEnd) endDate = intervalEnd;
			}


			int weekNumber = repeatDataRow["week_number"] == DBNull.Value ? -1 : Convert.ToInt16(repeatDataRow["week_number"]);
			bool[] weekDay = new bool[7] {
            	Convert.ToBoolean(repeatDataRow["sun"]),
            	Convert.ToBoolean(repeatDataRow["mon"]),
            	Convert.ToBoolean(repeatDataRow["tue"]),
            	Convert.ToBoolean(repeatDataRow["wed"]),
            	Convert.ToBoolean(repeatDataRow["thu"]),
            	Convert.ToBoolean(repeatDataRow["fri"]),
            	Convert.ToBoolean(repeatDataRow["sat"]) };
			// Packs the selected weekdays (Sunday is 0) in ascending order, with the reminder time
			// on each of those days in the first event's week. For an event on Wednesday with
			// Monday and Friday selected, weekDays starts [1,5] and newdates is start-2 days and
			// start+2 days; unused slots stay 0.
			int[] weekDays = new int[7];
			DateTime[] newdates = new DateTime[7];
			int currentDayNumber = (int)currentEventDate.DayOfWeek;
			for (int i = 0, j = 0; i < weekDay.Length; i++)
			{
				if (weekDay[i])
				{
					weekDays[j] = i;
					newdates[j] = startDate.AddDays(i - currentDayNumber);
					j++;
				}
			}

			int currentWeekDayIndex = 0;
			int currentWeekOffset = 0;
 			// When the first selected day comes before the event's weekday, the walk starts at the
 			// event's own slot; if that day is not selected, it stays at slot 0.
 			if (weekDays[0] < currentDayNumber)
			{

				for (int i = 0; i < weekDays.Length; i++)
				{
					if (currentDayNumber == weekDays[i])
					{
						currentWeekDayIndex = i;
						break;
					}
				}
			}

			int counter = 0;
			DateTime nextDate = startDate;

			for (int currentCount = 0; startDate <= endDate; currentCount++)
			{
				Console.WriteLine("intervalFrom = " + intervalFrom.ToString());
				Console.WriteLine("timeFrom\t\t= " + startDate.ToString());
				Console.WriteLine("endDate\t\t= " + endDate.ToString());


				bool excluded = false;
				// Exclusions are matched by occurrence number: id_repeat equal to the loop's count
				// skips that occurrence.
				foreach (DataRow item in exclusions.Rows)
				{
					if (Convert.ToInt32(item["id_repeat"]) == currentCount)
					{
						Console.WriteLine("This is an exclusion");
						excluded = true;
					}
				}

				if (!excluded && intervalFrom <= startDate && startDate <= endDate)
				{
					reminderTime = startDate;
					// nextDate is still the initial start on the first pass, so eventStartTime is
					// always the start of the occurrence just found.
					eventStartTime = nextDate.AddSeconds(offset);
					return true;
				}
				switch (repeatPeriod)
				{
					case (int)Periods.Day:
						counter++;
						// Daily steps always count from the first occurrence; with repeatOrder 2
						// the occurrences are days 0, 2, 4 and so on.
						nextDate = firstStartDate.AddDays(repeatOrder * counter);
						break;

					case (int)Periods.Week:
						// Moves to the next filled slot, where a 0 marks an unused slot. Otherwise
						// it goes back to slot 0 and one more week step. With [1,5] and
						// repeatOrder 2 this gives Monday, Friday, then Monday two weeks later.
						if (currentWeekDayIndex + 1 < weekDays.Length && weekDays[currentWeekDayIndex + 1] > 0)
						{
							currentWeekDayIndex++;
						}
						else
						{
							currentWeekDayIndex = 0;
							currentWeekOffset++;
						}
						nextDate = newdates[currentWeekDayIndex].AddDays(7 * repeatOrder * currentWeekOffset);
						break;

					case (int)Periods.Month:
					case (int)Periods.Year:
						if (repeatDataRow["week_number"] == DBNull.Value)
						{
							bool correctDay = true;

							do
							{
								counter++;
								if (repeatPeriod == (int)Periods.Month)
									nextDate = currentEventDate.AddMonths(counter * repeatOrder).AddSeconds(-offset);
								else
									nextDate = currentEventDate.AddYears(counter * repeatOrder).AddSeconds(-offset);
								// AddMonths and AddYears clamp to the month's last day, so a
								// shifted date on another day of the month is rejected and the
								// counter keeps going. Monthly from 31 January skips 28 February
								// and lands on 31 March.
								if (nextDate.AddSeconds(offset).Day == currentEventDate.Day)
									correctDay = false;
								else
									nextDate = startDate;
							}
							while (correctDay);

						}
						else
						{
							counter++;

							if (repeatPeriod == (int)Periods.Month)
							{
								// Weekday-of-month rules shift the first of the event's month and
								// then pick the weekday of the first selected day within that
								// month.
								DateTime TimeFromFirstMonthDay = new DateTime(currentEventDate.Year, currentEventDate.Month, 1, currentEventDate.Hour, currentEventDate.Minute, currentEventDate.Second);
								DateTime monthAfterRepeatPeriod = TimeFromFirstMonthDay.AddMonths(counter * repeatOrder);
								nextDate = GetDateInMonth(monthAfterRepeatPeriod, weekNumber, weekDays[0]).AddSeconds(-offset);

							}
							else
							{
								DateTime TimeFromFirstMonthDay = new DateTime(currentEventDate.Year, currentEventDate.Month, 1, currentEventDate.Hour, currentEventDate.Minute, currentEventDate.Second);
								TimeFromFirstMonthDay = TimeFromFirstMonthDay.AddYears(counter * repeatOrder);

								nextDate = GetDateInMonth(TimeFromFirstMonthDay, weekNumber, weekDays[0]).AddSeconds(-offset);
							}
						}
						break;
				}
				startDate = nextDate;
			}
			return false;
		}

		/// <summary>
		/// Expects date to be the first of a month and returns the weekNumber-th weekDay of that
		/// month, counting from 0, or the last one when weekNumber is 4. Days are renumbered from
		/// Monday as 1 to Sunday as 7. For a month starting on Wednesday with Monday as target and
		/// week 0: 1-3+7=5 days on, which is the 6th.
		/// </summary>
		private DateTime GetDateInMonth(DateTime date, int weekNumber, int weekDay)
		{
			int currentDay = 0;
			int currentDayNumber;
			if (weekDay == 0) weekDay = 7;
			if (weekNumber != 4)
			{
				DateTime monthStart = new DateTime(date.Year, date.Month, 1);
				currentDayNumber = (int)monthStart.DayOfWeek;
				if (currentDayNumber == 0) currentDayNumber = 7;
				currentDay = 7 * weekNumber;
				if (currentDayNumber > weekDay) currentDay = currentDay + 7;
			}
			else
			{
				// For the last weekday it counts back from the month's end. In a 31-day month
				// ending on Tuesday with Friday as target, it steps back a week: 5-2-7+30=26 days
				// after the 1st, which is the 27th.
				DateTime monthEnd = new DateTime(date.Year, date.Month, 1).AddMonths(1).AddDays(-1);
				currentDayNumber = (int)monthEnd.DayOfWeek;
				if (currentDayNumber == 0) currentDayNumber = 7;
				if (currentDayNumber < weekDay) currentDay = -7;
				currentDay += monthEnd.Day - 1;
			}
			return date.AddDays(weekDay - currentDayNumber + currentDay);
		}
	}
}
