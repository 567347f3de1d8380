using System;
using System.Data;
using System.Web;
using System.Web.Mail;
using WebMail;
using LitJson;

namespace Calendar_NET
{
	public class Event
	{
		#region Properties

		public int EventID { get { return _event_id; } }
		public int CalendarID { get { return _calendar_id; } set { _calendar_id = value; } }
		public DateTime EventTimeFrom {	get { return _event_timefrom; } set { _event_timefrom = value; } }
		public DateTime EventTimeTill { get { return _event_timetill; } set { _event_timetill = value; } }
		public bool EventAllday { get { return _event_allday; } set { _event_allday = value; } }
		public string EventName { get { return _event_name; } set { _event_name = value; } }
		public string EventText { get { return _event_text; } set { _event_text = value; } }
		public byte EventPriority { get { return _event_priority; } set { _event_priority = value; } }
		public byte EventRepeats { get { return _event_repeats; } set { _event_repeats = value; } }
		public string EventStrID { get { return _event_str_id; } set { _event_str_id = value; } }
		public DateTime EventLastModified { get { return _event_last_modified; } set { _event_last_modified = value; } }
		public string OwnerEmail { get { return _ownerEmail; } set { _ownerEmail = value; } }
		public byte AppointmentAccess { get { return _appointmentAccess; } set { _appointmentAccess = value; } }

		public int IDUser { get { return _id_user; } }
		
		#endregion Properties
		
		#region Private members

		private int _event_id;
		private int _calendar_id;
		private DateTime _event_timefrom = DateTime.MinValue;
		private DateTime _event_timetill = DateTime.MinValue;
		private bool _event_allday;
		private string _event_name = string.Empty;
		private string _event_text = string.Empty;
		private byte _event_priority;
		private byte _event_repeats;
		private string _event_str_id = string.Empty;
		private DateTime _event_last_modified = DateTime.MinValue;
		private string _ownerEmail = string.Empty;
		private byte _appointmentAccess = 1;

		private int _id_user;

		private Reminder _reminder;
		
		#endregion Private members

		#region Private constructors
        
		private Event()
		{
		}

		#endregion Private constructors

		#region Public methods

		/// <summary>
		/// Creates new event and returns formed Event object, containing all new event info.
		/// </summary>
		/// <param name="calendar_id">ID of owner calendar</param>
		/// <param name="event_timefrom">date and time of event start</param>
		/// <param name="event_timetill">date and time of event end</param>
		/// <param name="event_allday">allday events should be shown at top of calendar view without time</param>
		/// <param name="event_name">name of event</param>
		/// <param name="event_text">text of event to be shown in view</param>
		/// <param name="event_priority">priority</param>
		/// <param name="event_repeats">repeat flag</param>
		/// <param name="event_str_id">global event id (for export\import)</param>
		/// <param name="event_last_modified">date of last modification</param>
		public static Event Create
		(
			int calendar_id,
			DateTime event_timefrom,
			DateTime event_timetill,
			bool event_allday,
			string event_name,
			string event_text,
			byte event_priority,
			byte event_repeats,
			string event_str_id,
			DateTime event_last_modified
		)
		{
			DBHelper dbHelper = new DBHelper();
			Event eventInfo = new Event();
			eventInfo._event_id = dbHelper.CreateEvent(calendar_id, event_timefrom, event_timetill, event_allday, event_name, event_text, event_priority, event_repeats, event_str_id, event_last_modified);
			eventInfo._calendar_id = calendar_id;
			eventInfo._event_timefrom = event_timefrom;
			eventInfo._event_timetill = event_timetill;
			eventInfo._event_allday = event_allday;
			eventInfo._event_name = event_name;
			eventInfo._event_text = event_text;
			eventInfo._event_priority = event_priority;
			eventInfo._event_repeats = event_repeats;
			eventInfo._event_str_id = event_str_id;
			eventInfo._event_last_modified = event_last_modified;

			Calendar calendar = Calendar.Load(calendar_id);
			if (calendar != null)
			{
				eventInfo._id_user = calendar.UserID;
			}
			
			return eventInfo;
		}

		/// <summary>
		/// Loads event information
		/// </summary>
		/// <param name="event_id">Event ID</param>
		/// <returns>Event object with event information</returns>
		public static Event Load(int event_id)
		{
			Event eventInfo = null;
			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectEvents(event_id, -1, null);
			if(dt.Rows != null && dt.Rows.Count > 0)
			{
				eventInfo = Parse(dt.Rows[0]);
			}
			return eventInfo;
		}

		/// <summary>
		/// Loads event info
		/// </summary>
		/// <param name="event_str_id">Global string ID</param>
		/// <returns>Event object</returns>
		public static Event Load(string event_str_id)
		{
			Event eventInfo = null;
			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectEvents(-1, -1, event_str_id);
			if (dt.Rows != null && dt.Rows.Count > 0)
			{
				eventInfo = Parse(dt.Rows[0]);
			}
			return eventInfo;
		}

		public string ToJson()
		{
		    return LitJson.JsonMapper.ToJson(null);
		}

		/// <summary>
		/// Saves object data back to database. Saves all object's properties not depending if they
		/// were changed or not.
		/// </summary>
		public void Save()
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.UpdateEvent(_event_id, _calendar_id,
				_event_timefrom,_event_timetill,
				_event_allday,_event_name,_event_text,
				_event_priority,_event_repeats, _event_str_id, _event_last_modified, _ownerEmail, _appointmentAccess);
		}

		/// <summary>
		/// Deletes the event.
		/// </summary>
		public void Delete()
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.DeleteEvent(null, _event_id);
		}

		/// <summary>
		/// Returns event's reminder.
		/// </summary>
		public Reminder GetReminder()
		{
			if (_reminder == null)
			{
				_reminder = Reminder.Load(_event_id);
			}
			return _reminder;
		}

		/// <summary>
		/// Sets event's reminder. Replaces existing reminder and saves it.
		/// </summary>
		public void SetReminder(Reminder reminder)
		{
			reminder.IDEvent = _event_id;
			_reminder = reminder;
			_reminder.Save();
		}

		/// <summary>
		/// Clears reminder of this object.
		/// </summary>
		public void ClearReminder()
		{
			Reminder reminder = Reminder.Load(_event_id);
			if (reminder != null)
			{
				reminder.Delete();
			}
		}

		/// <summary>
		/// Clears all repeats and exclusion of this event
		/// </summary>
		public void ClearRepeats()
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.DeleteRepeatsAndExclusions(_event_id);
		}
		#endregion Public methods
		
		/// <summary>
		/// Parses DataRow to Event object.
		/// </summary>
		public static Event Parse(DataRow dr)
		{
			Event eventItem = null;
			if (dr != null)
			{
				eventItem = new Event();
				eventItem._event_id = Convert.ToInt32(dr["event_id"]);
				eventItem._calendar_id = Convert.ToInt32(dr["calendar_id"]);
				eventItem._event_timefrom = Convert.ToDateTime(dr["event_timefrom"]);
				eventItem._event_timetill = Convert.ToDateTime(dr["event_timetill"]);
				eventItem._event_allday = Convert.ToBoolean(dr["event_allday"]);
				eventItem._event_name = Utils.ConvertFromDBString(null, dr["event_name"].ToString());
				eventItem._event_text = Utils.ConvertFromDBString(null, dr["event_text"].ToString());
				eventItem._event_priority = Convert.ToByte(dr["event_priority"]);
				eventItem._event_repeats = Convert.ToByte(dr["event_repeats"]);
				eventItem._event_str_id = Utils.ConvertFromDBString(null, dr["event_str_id"].ToString());
				eventItem._event_last_modified = dr["event_last_modified"] != DBNull.Value ? Convert.ToDateTime(dr["event_last_modified"]) : DateTime.MinValue;
				eventItem._ownerEmail = Utils.ConvertFromDBString(null, dr["event_owner_email"].ToString());
				eventItem._appointmentAccess = Convert.ToByte(dr["event_appointment_access"]);
				eventItem._id_user = Convert.ToInt32(dr["user_id"]);
			}
			return eventItem;
		}
	}
}
