/*
 * Wraps one calendar row. The static methods either insert a new row through DBHelper (Create) or
 * read a row back and map its columns onto the private fields (Load, Parse). The instance methods
 * write every field back (Save), remove the row (Delete) or read the calendar's events
 * (GetEvents). Each call makes its own DBHelper, so no database object is shared between calls.
 */
using System;
using System.Data;
using System.Globalization;

namespace Calendar_NET
{
	public class Calendar
	{
		/// <summary>
		/// Set only by Create, from the insert's result, or by Parse, from the row. With no setter,
		/// callers cannot point an instance at another row.
		/// </summary>
		private int _calendar_id = 0;
		private int _user_id = 0;
		private string _calendar_name = String.Empty;
		private string _calendar_description = String.Empty;
		private int _calendar_color = 0;
		private bool _calendar_active = false;
		private string _calendar_str_id = String.Empty;

		public int CalendarID
		{
			get { return _calendar_id; }
		}

		public int UserID
		{
			get { return _user_id; }
			set { _user_id = value; }
		}

		public string CalendarName
		{
			get { return _calendar_name; }
			set { _calendar_name = value; }
		}

		public string CalendarDescription
		{
			get { return _calendar_description; }
			set { _calendar_description = value; }
		}

		public int CalendarColor
		{
			get { return _calendar_color; }
			set { _calendar_color = value; }
		}

		public bool CalendarActive
		{
			get { return _calendar_active; }
			set { _calendar_active = value; }
		}

		public string CalendarStrID
		{
			get { return _calendar_str_id; }
			set { _calendar_str_id = value; }
		}

		/// <summary>
		/// Private, so instances come only from Create, Load or Parse.
		/// </summary>
		private Calendar()
		{
		}

		/// <summary>
		/// Inserts first, then builds the object with the id the insert returned. Color and active
		/// are not passed to the insert and keep their defaults of 0 and false here.
		/// </summary>
		public static Calendar Create(int user_id, string name, string desc, string relcalid)
		{
			DBHelper db = new DBHelper();
			return new Calendar() {
				_calendar_id = db.CreateCalendar(user_id, name, desc, relcalid),
				_user_id = user_id,
				_calendar_name = name,
				_calendar_description = desc,
				_calendar_str_id = relcalid};
		}

		public static Calendar Load(int calendar_id)
		{
			Calendar calendar = null;
			DBHelper db = new DBHelper();
			DataTable dt = db.SelectCalendar(calendar_id);
			// A missing calendar yields null, not an exception. If several rows match, only the
			// first is used.
			if (dt.Rows != null && dt.Rows.Count > 0) {
				calendar = Parse(dt.Rows[0]);
			}
			return calendar;
		}

		public static Calendar Load(int user_id, string str_id)
		{
			Calendar calendar = null;
			DBHelper db = new DBHelper();
			DataTable dt = db.SelectCalendar(user_id, str_id);
			if (dt.Rows != null && dt.Rows.Count > 0) {
				calendar = Parse(dt.Rows[0]);
			}
			return calendar;
		}

		/// <summary>
		/// Returns null for a null row. Text columns go through WebMail.Utils.ConvertFromDBString.
		/// Numeric and boolean columns are converted directly, and Convert throws if one of them
		/// holds DBNull.
		/// </summary>
		public static Calendar Parse(DataRow dr)
		{
			Calendar calendar = null;
			if (dr != null) {
				calendar = new Calendar();
				calendar._calendar_id = Convert.ToInt32(dr["calendar_id"]);
				calendar._user_id = Convert.ToInt32(dr["user_id"]);
				calendar._calendar_name = WebMail.Utils.ConvertFromDBString(null, dr["calendar_name"].ToString());
				calendar._calendar_description = WebMail.Utils.ConvertFromDBString(null, dr["calendar_description"].ToString());
				calendar._calendar_color = Convert.ToInt32(dr["calendar_color"]);
				calendar._calendar_active = Convert.ToBoolean(dr["calendar_active"]);
				calendar._calendar_str_id = WebMail.Utils.ConvertFromDBString(null, dr["calendar_str_id"].ToString());
			}
			return calendar;
		}

		public void Save()
		{
			DBHelper db = new DBHelper();
			db.UpdateCalendar(_calendar_id, _user_id, _calendar_name, _calendar_description,
				_calendar_color, _calendar_active, _calendar_str_id);
		}

		public void Delete()
		{
			DBHelper db = new DBHelper();
			// Both ids are passed as invariant-culture strings, so the current culture's number
			// format plays no part.
			db.DeleteCalendar(_calendar_id.ToString(CultureInfo.InvariantCulture), _user_id.ToString(CultureInfo.InvariantCulture));
		}

		public Event[] GetEvents()
		{
			System.Collections.Generic.List<Event> calendar_events = new System.Collections.Generic.List<Event>();
			DBHelper db = new DBHelper();
			DataTable dt = db.SelectEvents(-1, _calendar_id, null);
			// Rows are parsed in the order the table returns them. With no rows the result is an
			// empty array, never null.
			if (dt.Rows != null && dt.Rows.Count > 0) {
				foreach (DataRow dr in dt.Rows) {
					calendar_events.Add(Event.Parse(dr));
				}
			}
			return calendar_events.ToArray();
		}
	}
}
