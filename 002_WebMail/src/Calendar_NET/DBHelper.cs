/*
 * The calendar's tables (acal_*) and the few web mail tables it reads, on the database of the
 * site's settings (MySQL/MariaDB). Table names take the settings' DbPrefix. Every value goes in as a
 * parameter, as the ICalendarDB layer this class implements takes them: a name and its text.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Globalization;
using LitJson;
using MySql.Data.MySqlClient;
using WebMail;
using WebMail.Constants;

namespace Calendar_NET
{
	public class DBHelper : ICalendarDB
	{
		private readonly string _dataFolder;
		private readonly string _connectionString;
		private readonly string _prefix;

		/// <summary>The user whose time zone GetTimeZone gives.</summary>
		public int _userid;

		public DBHelper() : this(Utils.GetDataFolderPath()) { }

		public DBHelper(string dataFolder)
		{
			_dataFolder = dataFolder;
			Settings settings = GetSettings();
			_connectionString = DbManager.GetConnectionString(settings);
			_prefix = settings.Common.DbPrefix;
		}

		public Settings GetSettings()
		{
			return new Settings().CreateInstance(_dataFolder);
		}

		#region ICalendarDB

		public DataTable ExecuteQuery(string sqlCmd)
		{
			return ExecuteQuery(sqlCmd, new NameValueCollection());
		}

		public DataTable ExecuteQuery(string sqlCmd, NameValueCollection pars)
		{
			DataTable table = new DataTable();
			Run(sqlCmd, pars, cmd => new MySqlDataAdapter(cmd).Fill(table));
			return table;
		}

		public int ExecuteNonQueryAndGetLastID(string sqlCmd, NameValueCollection pars)
		{
			long id = 0;
			Run(sqlCmd, pars, cmd => { cmd.ExecuteNonQuery(); id = cmd.LastInsertedId; });
			return (int)id;
		}

		public bool ExecuteNonQuery(string sqlCmd, NameValueCollection pars)
		{
			int rows = 0;
			Run(sqlCmd, pars, cmd => { rows = cmd.ExecuteNonQuery(); });
			return rows > 0;
		}

		public object ExecuteScalar(string sqlCmd, NameValueCollection pars)
		{
			object result = null;
			Run(sqlCmd, pars, cmd => { result = cmd.ExecuteScalar(); });
			return result;
		}

		private void Run(string sqlCmd, NameValueCollection pars, Action<MySqlCommand> action)
		{
			try
			{
				using (MySqlConnection connection = new MySqlConnection(_connectionString))
				using (MySqlCommand cmd = new MySqlCommand(sqlCmd.Replace("#__", _prefix), connection))
				{
					foreach (string name in pars.AllKeys)
					{
						cmd.Parameters.AddWithValue(name, (object)pars[name] ?? DBNull.Value);
					}
					connection.Open();
					action(cmd);
				}
			}
			catch (MySqlException ex)
			{
				throw new CalendarDatabaseException(ex.Message, ex);
			}
		}

		/// <summary>
		/// Parameters from name, value, name, value ...: dates as 'yyyy-MM-dd HH:mm:ss', booleans as 1/0.
		/// </summary>
		private static NameValueCollection Pars(params object[] namesAndValues)
		{
			NameValueCollection pars = new NameValueCollection();
			for (int i = 0; i + 1 < namesAndValues.Length; i += 2)
			{
				object value = namesAndValues[i + 1];
				string text;
				if (value == null) text = null;
				else if (value is DateTime) text = DbDate((DateTime)value);
				else if (value is bool) text = (bool)value ? "1" : "0";
				else text = Convert.ToString(value, CultureInfo.InvariantCulture);
				pars.Add((string)namesAndValues[i], text);
			}
			return pars;
		}

		private static string DbDate(DateTime date)
		{
			return date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
		}

		#endregion

		#region Reminders and cron runs

		/// <summary>
		/// The latest reminder time the last run sent up to; when nothing was sent yet, now.
		/// </summary>
		public DateTime GetCronRun()
		{
			object last = ExecuteScalar("SELECT run_date_log FROM #__acal_cron_runs ORDER BY id_run DESC LIMIT 1", Pars());
			return (last == null || last == DBNull.Value) ? DateTime.UtcNow : Convert.ToDateTime(last);
		}

		public void SaveCronRun(DateTime runDate, DateTime runDateLog)
		{
			ExecuteNonQuery("INSERT INTO #__acal_cron_runs (run_date, run_date_log) VALUES (@run_date, @run_date_log)",
				Pars("@run_date", runDate, "@run_date_log", runDateLog));
		}

		public void TrimCronRunLog(int keep)
		{
			ExecuteNonQuery("DELETE FROM #__acal_cron_runs WHERE (SELECT COUNT(*) FROM (SELECT id_run FROM #__acal_cron_runs) newer WHERE newer.id_run > #__acal_cron_runs.id_run) >= @keep",
				Pars("@keep", keep));
		}

		/// <summary>
		/// Reminders not sent yet, and every reminder of a repeating event, with their event and calendar.
		/// </summary>
		public DataTable SelectPendingCronReminders()
		{
			return ExecuteQuery(@"SELECT r.id_reminder, COALESCE(r.id_user, c.user_id) AS user_id, e.event_id, e.event_name, e.event_text,
				e.event_timefrom, r.remind_offset, e.event_repeats, c.calendar_name, c.calendar_color
				FROM #__acal_reminders r
				INNER JOIN #__acal_events e ON e.event_id = r.id_event
				INNER JOIN #__acal_calendars c ON c.calendar_id = e.calendar_id
				WHERE r.sent = 0 OR e.event_repeats = 1", Pars());
		}

		public void MarkReminderSent(string idReminder)
		{
			ExecuteNonQuery("UPDATE #__acal_reminders SET sent = 1 WHERE id_reminder = @id_reminder", Pars("@id_reminder", idReminder));
		}

		public int CreateReminder(string id_event, string id_user, string remind_offset)
		{
			return ExecuteNonQueryAndGetLastID("INSERT INTO #__acal_reminders (id_event, id_user, remind_offset) VALUES (@id_event, @id_user, @remind_offset)",
				Pars("@id_event", id_event, "@id_user", id_user, "@remind_offset", remind_offset));
		}

		/// <summary>-1 for either id selects any.</summary>
		public DataTable SelectReminder(int id_reminder, int id_event)
		{
			return ExecuteQuery("SELECT * FROM #__acal_reminders WHERE (@id_reminder = -1 OR id_reminder = @id_reminder) AND (@id_event = -1 OR id_event = @id_event)",
				Pars("@id_reminder", id_reminder, "@id_event", id_event));
		}

		public void UpdateReminder(int id_reminder, int id_event, int id_user, byte notice_type, int remind_offset, int sent)
		{
			ExecuteNonQuery(@"UPDATE #__acal_reminders SET id_event = @id_event, id_user = @id_user, notice_type = @notice_type,
				remind_offset = @remind_offset, sent = @sent WHERE id_reminder = @id_reminder",
				Pars("@id_reminder", id_reminder, "@id_event", id_event, "@id_user", id_user, "@notice_type", notice_type, "@remind_offset", remind_offset, "@sent", sent));
		}

		public void DeleteReminder(string id_reminder)
		{
			ExecuteNonQuery("DELETE FROM #__acal_reminders WHERE id_reminder = @id_reminder", Pars("@id_reminder", id_reminder));
		}

		#endregion

		#region Generic and user rows

		/// <summary>The rows of table whose column equals value (table and column are the caller's names).</summary>
		public DataTable Select(string table, string column, string value)
		{
			return ExecuteQuery("SELECT * FROM #__" + table + " WHERE " + column + " = @value", Pars("@value", value));
		}

		/// <summary>The first default account of the user, -1 when there is none.</summary>
		public int SelectFirstDefaultAccountId(int userId)
		{
			object id = ExecuteScalar("SELECT id_acct FROM #__awm_accounts WHERE id_user = @id_user AND def_acct = 1 AND deleted = 0 ORDER BY id_acct LIMIT 1",
				Pars("@id_user", userId));
			return (id == null || id == DBNull.Value) ? -1 : Convert.ToInt32(id);
		}

		/// <summary>
		/// The user of the one default account with this address: -1 when several users have it,
		/// 0 when nobody has (an outside address).
		/// </summary>
		public int GetUserIDForNonMultipleAccountsByEmail(string email)
		{
			DataTable users = ExecuteQuery("SELECT DISTINCT id_user FROM #__awm_accounts WHERE email = @email AND def_acct = 1", Pars("@email", email));
			if (users.Rows.Count > 1) return -1;
			return users.Rows.Count == 1 ? Convert.ToInt32(users.Rows[0]["id_user"]) : 0;
		}

		public DataTable SelectUserData(int user_id)
		{
			return Select("acal_users_data", "user_id", user_id.ToString(CultureInfo.InvariantCulture));
		}

		/// <summary>The UTC offset in minutes of _userid's time zone, or of the site's when the user chose none.</summary>
		public int GetTimeZone()
		{
			DataTable dt = SelectUserData(_userid);
			object zone = dt.Rows.Count > 0 ? dt.Rows[0]["timezone"] : DBNull.Value;
			TimeZoneItem item = new TimeZones()[zone == DBNull.Value ? GetSettings().Common.DefaultTimeZone : Convert.ToInt32(zone)];
			return item == null ? 0 : (int)TimeSpan.Parse(item.Offset.TrimStart('+'), CultureInfo.InvariantCulture).TotalMinutes;
		}

		public bool IsUserDataExists(int user_id)
		{
			return SelectUserData(user_id).Rows.Count > 0;
		}

		public void InsertUsersData(int user_id, byte timeformat, byte dateformat, byte showweekends, byte workdaystarts, byte workdayends,
			byte showworkday, byte weekstartson, byte defaulttab, string country, short timezone, byte alltimezones)
		{
			ExecuteNonQuery(@"INSERT INTO #__acal_users_data (user_id, timeformat, dateformat, showweekends, workdaystarts, workdayends, showworkday,
				weekstartson, defaulttab, country, timezone, alltimezones) VALUES (@user_id, @timeformat, @dateformat, @showweekends, @workdaystarts,
				@workdayends, @showworkday, @weekstartson, @defaulttab, @country, @timezone, @alltimezones)",
				Pars("@user_id", user_id, "@timeformat", timeformat, "@dateformat", dateformat, "@showweekends", showweekends,
					"@workdaystarts", workdaystarts, "@workdayends", workdayends, "@showworkday", showworkday, "@weekstartson", weekstartson,
					"@defaulttab", defaulttab, "@country", country, "@timezone", timezone, "@alltimezones", alltimezones));
		}

		public void UpdateUsersData(int settings_id, int user_id, byte timeformat, byte dateformat, byte showweekends, byte workdaystarts,
			byte workdayends, byte showworkday, byte weekstartson, byte defaulttab, string country, short timezone, byte alltimezones,
			byte autoaddinvitation, string reminders_web_url)
		{
			ExecuteNonQuery(@"UPDATE #__acal_users_data SET user_id = @user_id, timeformat = @timeformat, dateformat = @dateformat,
				showweekends = @showweekends, workdaystarts = @workdaystarts, workdayends = @workdayends, showworkday = @showworkday,
				weekstartson = @weekstartson, defaulttab = @defaulttab, country = @country, timezone = @timezone, alltimezones = @alltimezones,
				autoaddinvitation = @autoaddinvitation, reminders_web_url = @reminders_web_url WHERE settings_id = @settings_id",
				Pars("@settings_id", settings_id, "@user_id", user_id, "@timeformat", timeformat, "@dateformat", dateformat,
					"@showweekends", showweekends, "@workdaystarts", workdaystarts, "@workdayends", workdayends, "@showworkday", showworkday,
					"@weekstartson", weekstartson, "@defaulttab", defaulttab, "@country", country, "@timezone", timezone,
					"@alltimezones", alltimezones, "@autoaddinvitation", autoaddinvitation, "@reminders_web_url", reminders_web_url));
		}

		#endregion

		#region Calendars

		public int CreateCalendar(int user_id, string name, string desc, string str_id)
		{
			return ExecuteNonQueryAndGetLastID(@"INSERT INTO #__acal_calendars (user_id, calendar_name, calendar_description, calendar_str_id)
				VALUES (@user_id, @name, @desc, @str_id)", Pars("@user_id", user_id, "@name", name, "@desc", desc, "@str_id", str_id));
		}

		/// <summary>The calendar a user starts with.</summary>
		public void InsertDefaultCalendar(int user_id)
		{
			CreateCalendar(user_id, "My Calendar", string.Empty, null);
		}

		public DataTable SelectCalendar(int calendar_id)
		{
			return ExecuteQuery("SELECT * FROM #__acal_calendars WHERE calendar_id = @calendar_id", Pars("@calendar_id", calendar_id));
		}

		public DataTable SelectCalendar(int user_id, string str_id)
		{
			return ExecuteQuery("SELECT * FROM #__acal_calendars WHERE user_id = @user_id AND calendar_str_id = @str_id", Pars("@user_id", user_id, "@str_id", str_id));
		}

		public DataTable SelectCalendarsDTByUserId(string userId)
		{
			return ExecuteQuery("SELECT * FROM #__acal_calendars WHERE user_id = @user_id ORDER BY calendar_id", Pars("@user_id", userId));
		}

		public void UpdateCalendar(int calendar_id, int user_id, string name, string desc, int color, bool active, string str_id)
		{
			ExecuteNonQuery(@"UPDATE #__acal_calendars SET user_id = @user_id, calendar_name = @name, calendar_description = @desc,
				calendar_color = @color, calendar_active = @active, calendar_str_id = @str_id WHERE calendar_id = @calendar_id",
				Pars("@calendar_id", calendar_id, "@user_id", user_id, "@name", name, "@desc", desc, "@color", color, "@active", active, "@str_id", str_id));
		}

		/// <summary>Removes the user's calendar with its events and everything hanging on them.</summary>
		public void DeleteCalendar(string calendar_id, string user_id)
		{
			foreach (DataRow row in SelectEvents(-1, Convert.ToInt32(calendar_id, CultureInfo.InvariantCulture), null).Rows)
			{
				if (row["user_id"].ToString() == user_id) DeleteEvent(null, Convert.ToInt32(row["event_id"]));
			}
			ExecuteNonQuery("DELETE FROM #__acal_calendars WHERE calendar_id = @calendar_id AND user_id = @user_id", Pars("@calendar_id", calendar_id, "@user_id", user_id));
		}

		#endregion

		#region Events, repeats and exclusions

		/// <summary>Events with their calendar's user_id; -1 or null leaves a filter out.</summary>
		public DataTable SelectEvents(int event_id, int calendar_id, string event_str_id)
		{
			return ExecuteQuery(@"SELECT e.*, c.user_id FROM #__acal_events e INNER JOIN #__acal_calendars c ON c.calendar_id = e.calendar_id
				WHERE (@event_id = -1 OR e.event_id = @event_id) AND (@calendar_id = -1 OR e.calendar_id = @calendar_id)
				AND (@str_id IS NULL OR e.event_str_id = @str_id) ORDER BY e.event_timefrom, e.event_id",
				Pars("@event_id", event_id, "@calendar_id", calendar_id, "@str_id", event_str_id));
		}

		public int CreateEvent(int calendar_id, DateTime from, DateTime till, bool allday, string name, string text, byte priority, byte repeats, string str_id, DateTime last_modified)
		{
			return ExecuteNonQueryAndGetLastID(@"INSERT INTO #__acal_events (calendar_id, event_timefrom, event_timetill, event_allday, event_name,
				event_text, event_priority, event_repeats, event_str_id, event_last_modified)
				VALUES (@calendar_id, @from, @till, @allday, @name, @text, @priority, @repeats, @str_id, @last_modified)",
				Pars("@calendar_id", calendar_id, "@from", from, "@till", till, "@allday", allday, "@name", name, "@text", text,
					"@priority", priority, "@repeats", repeats, "@str_id", str_id, "@last_modified", last_modified));
		}

		public void UpdateEvent(int event_id, int calendar_id, DateTime from, DateTime till, bool allday, string name, string text, byte priority,
			byte repeats, string str_id, DateTime last_modified, string owner_email, int appointment_access)
		{
			ExecuteNonQuery(@"UPDATE #__acal_events SET calendar_id = @calendar_id, event_timefrom = @from, event_timetill = @till,
				event_allday = @allday, event_name = @name, event_text = @text, event_priority = @priority, event_repeats = @repeats,
				event_str_id = @str_id, event_last_modified = @last_modified, event_owner_email = @owner_email,
				event_appointment_access = @appointment_access WHERE event_id = @event_id",
				Pars("@event_id", event_id, "@calendar_id", calendar_id, "@from", from, "@till", till, "@allday", allday, "@name", name,
					"@text", text, "@priority", priority, "@repeats", repeats, "@str_id", str_id, "@last_modified", last_modified,
					"@owner_email", owner_email, "@appointment_access", appointment_access));
		}

		/// <summary>Removes the event and what hangs on it; transaction is unused (null).</summary>
		public void DeleteEvent(object transaction, int event_id)
		{
			NameValueCollection pars = Pars("@event_id", event_id);
			foreach (string child in new string[] { "acal_reminders", "acal_eventrepeats", "acal_exclusions", "acal_appointments" })
			{
				ExecuteNonQuery("DELETE FROM #__" + child + " WHERE id_event = @event_id", pars);
			}
			ExecuteNonQuery("DELETE FROM #__acal_events WHERE event_id = @event_id", pars);
		}

		public void DeleteRepeatsAndExclusions(int event_id)
		{
			ExecuteNonQuery("DELETE FROM #__acal_eventrepeats WHERE id_event = @event_id", Pars("@event_id", event_id));
			ExecuteNonQuery("DELETE FROM #__acal_exclusions WHERE id_event = @event_id", Pars("@event_id", event_id));
		}

		public DataTable SelectRepeatEvent(string eventId)
		{
			return ExecuteQuery("SELECT * FROM #__acal_eventrepeats WHERE id_event = @id_event", Pars("@id_event", eventId));
		}

		public DataTable SelectExclusion(int eventId)
		{
			return ExecuteQuery("SELECT * FROM #__acal_exclusions WHERE id_event = @id_event ORDER BY id_repeat", Pars("@id_event", eventId));
		}

		/// <summary>The event of the calendar with this iCalendar UID (0 when none); repeat_id: its repeat row.</summary>
		public int GetEventIDByStrID(int calendar_id, string str_id, out int repeat_id)
		{
			DataTable dt = ExecuteQuery(@"SELECT e.event_id, r.id_repeat FROM #__acal_events e LEFT JOIN #__acal_eventrepeats r ON r.id_event = e.event_id
				WHERE e.calendar_id = @calendar_id AND e.event_str_id = @str_id", Pars("@calendar_id", calendar_id, "@str_id", str_id));
			repeat_id = (dt.Rows.Count > 0 && dt.Rows[0]["id_repeat"] != DBNull.Value) ? Convert.ToInt32(dt.Rows[0]["id_repeat"]) : 0;
			return dt.Rows.Count > 0 ? Convert.ToInt32(dt.Rows[0]["event_id"]) : 0;
		}

		public void CreateExclusion(int id_event, int id_calendar, int id_repeat, DateTime from, DateTime till, string name, string text, bool allday,
			DateTime last_modified, DateTime recurrence_date)
		{
			ExecuteNonQuery(@"INSERT INTO #__acal_exclusions (id_event, id_calendar, id_repeat, event_timefrom, event_timetill, event_name, event_text,
				event_allday, event_last_modified, id_recurrence_date) VALUES (@id_event, @id_calendar, @id_repeat, @from, @till, @name, @text,
				@allday, @last_modified, @recurrence_date)",
				Pars("@id_event", id_event, "@id_calendar", id_calendar, "@id_repeat", id_repeat, "@from", from, "@till", till, "@name", name,
					"@text", text, "@allday", allday, "@last_modified", last_modified, "@recurrence_date", recurrence_date));
		}

		public void CreateEventRepeats(int id_event, RepeatPeriodEnum period, byte order, byte num, DateTime until, byte week_number, byte repeat_end,
			byte excluded, byte sun, byte mon, byte tue, byte wed, byte thu, byte fri, byte sat)
		{
			ExecuteNonQuery(@"INSERT INTO #__acal_eventrepeats (id_event, repeat_period, repeat_order, repeat_num, repeat_until, week_number, repeat_end,
				excluded, sun, mon, tue, wed, thu, fri, sat) VALUES (@id_event, @period, @order, @num, @until, @week_number, @repeat_end,
				@excluded, @sun, @mon, @tue, @wed, @thu, @fri, @sat)",
				Pars("@id_event", id_event, "@period", (int)period, "@order", order, "@num", num, "@until", until, "@week_number", week_number,
					"@repeat_end", repeat_end, "@excluded", excluded, "@sun", sun, "@mon", mon, "@tue", tue, "@wed", wed, "@thu", thu, "@fri", fri, "@sat", sat));
		}

		#endregion

		#region A user's days (the PDA calendar)

		/// <summary>Events with their repeat rule (repeat columns NULL for a single event).</summary>
		private const string EventsSql = @"SELECT e.*, r.id_repeat, r.repeat_period, r.repeat_order, r.repeat_num, r.repeat_until, r.week_number,
			r.repeat_end, r.sun, r.mon, r.tue, r.wed, r.thu, r.fri, r.sat FROM #__acal_events e
			LEFT JOIN #__acal_eventrepeats r ON r.id_event = e.event_id AND e.event_repeats = 1";

		/// <summary>The calendars @user_id sees: his own and those shared with him, each that he keeps active.</summary>
		private const string ActiveCalendars = @"(SELECT calendar_id FROM #__acal_calendars WHERE user_id = @user_id AND calendar_active = 1
			UNION SELECT id_calendar FROM #__acal_sharing WHERE id_to_user = @user_id AND calendar_active = 1)";

		/// <summary>An EventsSql row: a single event, or a Repeatable one with its rule.</summary>
		private static CalendarEvent ReadEvent(DataRow row)
		{
			CalendarEvent ev = new CalendarEvent() {
				event_id = Convert.ToInt32(row["event_id"]),
				calendar_id = Convert.ToInt32(row["calendar_id"]),
				event_timefrom = Convert.ToDateTime(row["event_timefrom"]),
				event_timetill = Convert.ToDateTime(row["event_timetill"]),
				event_allday = Convert.ToBoolean(row["event_allday"]),
				event_name = Utils.ConvertFromDBString(null, row["event_name"].ToString()),
				event_text = Utils.ConvertFromDBString(null, row["event_text"].ToString())
			};
			if (row["id_repeat"] == DBNull.Value) return ev;
			ev.event_type = CalendarEventType.Repeatable;
			ev.repeat_period = (CalendarEventRepeatPeriod)Convert.ToInt32(row["repeat_period"]);
			ev.repeat_order = Convert.ToInt32(row["repeat_order"]);
			ev.repeats_num = Convert.ToInt32(row["repeat_end"]) == (int)RepeatEndEnum.EndsAfterNIterations ? Convert.ToInt32(row["repeat_num"]) : 0;
			ev.is_repeat_until_limit = Convert.ToInt32(row["repeat_end"]) == (int)RepeatEndEnum.EndsByDate;
			ev.repeat_until = row["repeat_until"] != DBNull.Value ? Convert.ToDateTime(row["repeat_until"]) : DateTime.MinValue;
			ev.week_number = row["week_number"] != DBNull.Value ? Convert.ToInt32(row["week_number"]) : -1;
			ev.sun = Convert.ToBoolean(row["sun"]); ev.mon = Convert.ToBoolean(row["mon"]); ev.tue = Convert.ToBoolean(row["tue"]);
			ev.wed = Convert.ToBoolean(row["wed"]); ev.thu = Convert.ToBoolean(row["thu"]); ev.fri = Convert.ToBoolean(row["fri"]);
			ev.sat = Convert.ToBoolean(row["sat"]);
			return ev;
		}

		/// <summary>The single events of the user's active calendars that overlap [from, till) (UTC); the last value is unused (null).</summary>
		public List<CalendarEvent> SelectEventsByPeriod(DateTime from, DateTime till, string userId, string unused)
		{
			List<CalendarEvent> events = new List<CalendarEvent>();
			foreach (DataRow row in ExecuteQuery(EventsSql + " WHERE r.id_repeat IS NULL AND e.calendar_id IN " + ActiveCalendars
				+ " AND e.event_timefrom < @till AND e.event_timetill >= @from", Pars("@user_id", userId, "@from", from, "@till", till)).Rows)
			{
				events.Add(ReadEvent(row));
			}
			return events;
		}

		/// <summary>
		/// The repeating events of the user's active calendars that begin before till, to be expanded by
		/// GetEventsSequence; excluded: the event has exclusions. The last value is unused (null).
		/// </summary>
		public List<CalendarEvent> SelectRepeatEvents(DateTime from, DateTime till, string userId, string unused)
		{
			List<CalendarEvent> events = new List<CalendarEvent>();
			foreach (DataRow row in ExecuteQuery(EventsSql + " WHERE r.id_repeat IS NOT NULL AND e.calendar_id IN " + ActiveCalendars
				+ " AND e.event_timefrom < @till", Pars("@user_id", userId, "@till", till)).Rows)
			{
				CalendarEvent ev = ReadEvent(row);
				ev.excluded = SelectExclusion(ev.event_id).Rows.Count > 0;
				events.Add(ev);
			}
			return events;
		}

		/// <summary>
		/// The exclusions of these events: occurrence excluded_occurence (from 0) of the event, replaced by the
		/// exclusion's own times or (is_deleted) dropped. One that does not overlap [from, till) comes as is_deleted:
		/// its occurrence is moved out of the period.
		/// </summary>
		public List<CalendarEvent> SelectExcludedEvents(DateTime from, DateTime till, string[] eventIds)
		{
			List<CalendarEvent> events = new List<CalendarEvent>();
			foreach (DataRow row in ExecuteQuery("SELECT * FROM #__acal_exclusions WHERE FIND_IN_SET(id_event, @ids)", Pars("@ids", string.Join(",", eventIds))).Rows)
			{
				CalendarEvent exclusion = ReadExclusion(row);
				exclusion.is_deleted |= exclusion.event_timefrom >= till || exclusion.event_timetill < from;
				events.Add(exclusion);
			}
			return events;
		}

		/// <summary>An acal_exclusions row: it replaces occurrence id_repeat + 1 (id_repeat counts from 0) by its own times, or (is_deleted) drops it.</summary>
		private static CalendarEvent ReadExclusion(DataRow row)
		{
			return new CalendarEvent() {
				event_id = Convert.ToInt32(row["id_event"]), calendar_id = Convert.ToInt32(row["id_calendar"]), event_type = CalendarEventType.Exclusion,
				event_timefrom = Convert.ToDateTime(row["event_timefrom"]), event_timetill = Convert.ToDateTime(row["event_timetill"]),
				event_allday = Convert.ToBoolean(row["event_allday"]), event_name = Utils.ConvertFromDBString(null, row["event_name"].ToString()),
				event_text = Utils.ConvertFromDBString(null, row["event_text"].ToString()), is_deleted = Convert.ToBoolean(row["is_deleted"]),
				excluded_occurence = Convert.ToInt32(row["id_repeat"]), current_occurence = Convert.ToInt32(row["id_repeat"]) + 1 };
		}

		/// <summary>The calendars shared with the user (with the share's calendar_active); activeOnly: those he keeps active.</summary>
		public DataTable SelectSharedCalendars(string userId, bool activeOnly)
		{
			return ExecuteQuery(@"SELECT c.calendar_id, c.calendar_name, c.calendar_color, s.calendar_active FROM #__acal_sharing s
				INNER JOIN #__acal_calendars c ON c.calendar_id = s.id_calendar WHERE s.id_to_user = @user_id AND (@active_only = 0 OR s.calendar_active = 1)",
				Pars("@user_id", userId, "@active_only", activeOnly));
		}

		public DataTable SelectCalendarsByCalId(string calendar_id)
		{
			return SelectCalendar(Convert.ToInt32(calendar_id, CultureInfo.InvariantCulture));
		}

		public void UpdateCalendarActive(string calendar_id, bool active)
		{
			ExecuteNonQuery("UPDATE #__acal_calendars SET calendar_active = @active WHERE calendar_id = @calendar_id", Pars("@calendar_id", calendar_id, "@active", active));
		}

		#endregion

		#region Appointments

		public int CreateAppoinment(int id_event, int id_user, string email, byte access_type, byte status, string hash)
		{
			return ExecuteNonQueryAndGetLastID(@"INSERT INTO #__acal_appointments (id_event, id_user, email, access_type, status, hash)
				VALUES (@id_event, @id_user, @email, @access_type, @status, @hash)",
				Pars("@id_event", id_event, "@id_user", id_user, "@email", email, "@access_type", access_type, "@status", status, "@hash", hash));
		}

		/// <summary>-1 for either id selects any.</summary>
		public DataTable SelectAppointments(int id_event, int id_user)
		{
			return ExecuteQuery("SELECT * FROM #__acal_appointments WHERE (@id_event = -1 OR id_event = @id_event) AND (@id_user = -1 OR id_user = @id_user) ORDER BY id_appointment",
				Pars("@id_event", id_event, "@id_user", id_user));
		}

		public DataTable SelectAppointments(int[] id_events, int id_user)
		{
			return ExecuteQuery("SELECT * FROM #__acal_appointments WHERE FIND_IN_SET(id_event, @id_events) AND (@id_user = -1 OR id_user = @id_user) ORDER BY id_appointment",
				Pars("@id_events", string.Join(",", Array.ConvertAll(id_events, id => id.ToString(CultureInfo.InvariantCulture))), "@id_user", id_user));
		}

		public DataTable SelectAppointment(string email, int id_event, int id_user)
		{
			return ExecuteQuery("SELECT * FROM #__acal_appointments WHERE email = @email AND id_event = @id_event AND (@id_user = -1 OR id_user = @id_user)",
				Pars("@email", email, "@id_event", id_event, "@id_user", id_user));
		}

		public DataTable SelectAppointment(int id_appointment, string hash)
		{
			return ExecuteQuery("SELECT * FROM #__acal_appointments WHERE id_appointment = @id_appointment AND hash = @hash",
				Pars("@id_appointment", id_appointment, "@hash", hash));
		}

		public void UpdateAppointment(int id_appointment, int id_event, int id_user, string email, byte access_type, byte status, string hash)
		{
			ExecuteNonQuery(@"UPDATE #__acal_appointments SET id_event = @id_event, id_user = @id_user, email = @email, access_type = @access_type,
				status = @status, hash = @hash WHERE id_appointment = @id_appointment",
				Pars("@id_appointment", id_appointment, "@id_event", id_event, "@id_user", id_user, "@email", email,
					"@access_type", access_type, "@status", status, "@hash", hash));
		}

		/// <summary>-1 for either id deletes any; transaction is unused (null).</summary>
		public void DeleteAppointments(object transaction, int id_event, int id_user)
		{
			ExecuteNonQuery("DELETE FROM #__acal_appointments WHERE (@id_event = -1 OR id_event = @id_event) AND (@id_user = -1 OR id_user = @id_user)",
				Pars("@id_event", id_event, "@id_user", id_user));
		}

		public void DeleteAppointment(int id_appointment, int id_event)
		{
			ExecuteNonQuery("DELETE FROM #__acal_appointments WHERE id_appointment = @id_appointment AND id_event = @id_event",
				Pars("@id_appointment", id_appointment, "@id_event", id_event));
		}

		public DataTable SelectAppointedEventsIdsForUserId(int userId)
		{
			return ExecuteQuery("SELECT id_event FROM #__acal_appointments WHERE id_user = @id_user", Pars("@id_user", userId));
		}

		#endregion

		#region Sharing

		public DataTable SelectShare(int id_share)
		{
			return ExecuteQuery("SELECT * FROM #__acal_sharing WHERE id_share = @id_share", Pars("@id_share", id_share));
		}

		public void UpdateShare(int id_share, int id_user, int id_calendar, int id_to_user, string str_to_email, byte int_access_level, bool calendar_active)
		{
			ExecuteNonQuery(@"UPDATE #__acal_sharing SET id_user = @id_user, id_calendar = @id_calendar, id_to_user = @id_to_user,
				str_to_email = @str_to_email, int_access_level = @int_access_level, calendar_active = @calendar_active WHERE id_share = @id_share",
				Pars("@id_share", id_share, "@id_user", id_user, "@id_calendar", id_calendar, "@id_to_user", id_to_user,
					"@str_to_email", str_to_email, "@int_access_level", int_access_level, "@calendar_active", calendar_active));
		}

		#endregion

		#region Publishing

		/// <summary>id_user, id_calendar and int_access_level of the publication with this hash.</summary>
		public DataTable GetCalendarParametersByHash(string hash)
		{
			return ExecuteQuery("SELECT id_user, id_calendar, int_access_level FROM #__acal_publications WHERE str_md5 = @hash", Pars("@hash", hash));
		}

		/// <summary>The calendar's id, name, description and color; empty when there is no such calendar.</summary>
		public IDictionary SelectPublicCalendarHash(string calendar_id)
		{
			OrderedDictionary json = new OrderedDictionary();
			Calendar calendar = Calendar.Load(Convert.ToInt32(calendar_id, CultureInfo.InvariantCulture));
			if (calendar != null)
			{
				json.Add("calendarId", calendar.CalendarID.ToString(CultureInfo.InvariantCulture));
				json.Add("name", Utils.EncodeHtml(calendar.CalendarName));
				json.Add("description", Utils.EncodeHtml(calendar.CalendarDescription));
				json.Add("color", calendar.CalendarColor.ToString(CultureInfo.InvariantCulture));
			}
			return json;
		}

		public string SelectPublicCalendar(string calendar_id)
		{
			return JsonMapper.ToJson(SelectPublicCalendarHash(calendar_id));
		}

		public string SelectEvents(string from, string till, string user_id, bool is_public, string calendar_id)
		{
			return JsonMapper.ToJson(SelectEventsHash(from, till, user_id, is_public, calendar_id));
		}

		/// <summary>
		/// The calendar's events that overlap [from, till) (dates as 'yyyy-MM-dd[ HH:mm:ss]', UTC), a repeating
		/// event once per occurrence, as GetEventsSequence expands it less its exclusions: event id -> occurrence
		/// number (0 for a single event) -> fields. user_id and is_public are as the published pages pass them
		/// ("0", true): the calendar id alone chooses the events.
		/// </summary>
		public IDictionary SelectEventsHash(string from, string till, string user_id, bool is_public, string calendar_id)
		{
			DateTime dtFrom = DateTime.Parse(from, CultureInfo.InvariantCulture);
			DateTime dtTill = DateTime.Parse(till, CultureInfo.InvariantCulture);
			List<CalendarEvent> events = new List<CalendarEvent>();
			DataTable dt = ExecuteQuery(EventsSql + " WHERE e.calendar_id = @calendar_id AND e.event_timefrom < @till AND (r.id_repeat IS NOT NULL OR e.event_timetill >= @from)",
				Pars("@calendar_id", calendar_id, "@from", dtFrom, "@till", dtTill));
			foreach (DataRow row in dt.Rows)
			{
				CalendarEvent ev = ReadEvent(row);
				if (ev.event_type != CalendarEventType.Repeatable)
				{
					events.Add(ev);
					continue;
				}
				foreach (DataRow exc in SelectExclusion(ev.event_id).Rows)
				{
					CalendarEvent exclusion = ReadExclusion(exc);
					ev.excluded_occurences_numbers.Add(exclusion.current_occurence);
					if (!exclusion.is_deleted && exclusion.event_timefrom < dtTill && exclusion.event_timetill >= dtFrom) events.Add(exclusion);
				}
				foreach (CalendarEvent occurrence in ev.GetEventsSequence(dtFrom, dtTill))
				{
					occurrence.event_allday = ev.event_allday;
					events.Add(occurrence);
				}
			}
			events.Sort(CalendarEvent.CompareEvents);

			OrderedDictionary json = new OrderedDictionary();
			foreach (CalendarEvent ev in events)
			{
				string eventKey = ev.event_id.ToString(CultureInfo.InvariantCulture);
				OrderedDictionary occurrences = json[eventKey] as OrderedDictionary;
				if (occurrences == null)
				{
					occurrences = new OrderedDictionary();
					json.Add(eventKey, occurrences);
				}
				occurrences[ev.current_occurence.ToString(CultureInfo.InvariantCulture)] = new OrderedDictionary {
					{ "eventId", eventKey },
					{ "calendarId", ev.calendar_id.ToString(CultureInfo.InvariantCulture) },
					{ "timeFrom", DbDate(ev.event_timefrom) },
					{ "timeTill", DbDate(ev.event_timetill) },
					{ "allDay", ev.event_allday ? "1" : "0" },
					{ "name", Utils.EncodeHtml(ev.event_name) },
					{ "text", Utils.EncodeHtml(ev.event_text) },
					{ "occurrence", ev.current_occurence.ToString(CultureInfo.InvariantCulture) }
				};
			}
			return json;
		}

		/// <summary>
		/// The UTC bounds of the current month's weeks in the time zone (minutes from UTC), the weeks beginning
		/// on weekStartsOn (0 Sunday): the first week's start and the start of the week after the last.
		/// </summary>
		public static string[] getMonthLimits(byte weekStartsOn, int timeZone)
		{
			DateTime now = DateTime.UtcNow.AddMinutes(timeZone);
			DateTime first = new DateTime(now.Year, now.Month, 1);
			DateTime next = first.AddMonths(1);
			DateTime start = first.AddDays(-(((int)first.DayOfWeek - weekStartsOn + 7) % 7));
			DateTime end = next.AddDays((weekStartsOn - (int)next.DayOfWeek + 7) % 7);
			return new string[] { DbDate(start.AddMinutes(-timeZone)), DbDate(end.AddMinutes(-timeZone)) };
		}

		/// <summary>{"error":{"code":..,"message":..}}</summary>
		public string GetErrorJsonString(string code, string message)
		{
			OrderedDictionary error = new OrderedDictionary { { "code", code }, { "message", message } };
			return JsonMapper.ToJson(new OrderedDictionary { { "error", error } });
		}

		#endregion
	}
}
