/*
 * Renders one day of a user's calendar on a PDA page. One-off events for the day are merged with
 * the generated occurrences of repeating events and with their surviving exceptions, then sorted,
 * colored by calendar and bound to a repeater. The day comes from the "from" query value
 * (yyyyMMdd, user's local time) or defaults to today. It is shifted to UTC by the stored offset in
 * minutes for the queries, and every displayed time is shifted back. Prev, next and today links
 * reload the page for another day, and each event links to the event screen by id and occurrence
 * number.
 */
using System;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Collections.Generic;
using System.Text;
using System.Data;
using Calendar_NET;
using System.Web.UI;
using System.Globalization;

namespace WebMail.PDA
{
	public class CalEventList : System.Web.UI.UserControl
	{
		protected Account acct;
		protected WebmailResourceManager _resMan;
		protected Label lblCalendarDate;
		protected HyperLink lnkPrevDay;
		protected HyperLink lnkNextDay;
		protected Repeater rptCalEvenList;
		protected HtmlGenericControl divNoItem;
		protected Label lblNoItem;
		protected HyperLink lnkPrevDay_bottom;
		protected HyperLink lnkNextDay_bottom;
		protected HyperLink lnkToday;

		protected void Page_Load(object sender, EventArgs e)
		{
			// Every query below needs the session account; the single-argument Response.Redirect
			// ends the request, so nothing after it runs without one.
			acct = (Account)Session["account"];
			if (acct == null)
			{
				Response.Redirect("default.aspx?error=1");
			}

			_resMan = new WebmailResourceManagerCreator().CreateResourceManager();
			lnkNextDay.Text = _resMan.GetString("Next");
			lnkPrevDay.Text = _resMan.GetString("Prev");
			lnkNextDay_bottom.Text = _resMan.GetString("Next");
			lnkPrevDay_bottom.Text = _resMan.GetString("Prev");

			lnkToday.Text = _resMan.GetString("ToolToday");

			DBHelper dbHelper = new DBHelper();
			dbHelper._userid = acct.IDUser;

			// Minutes between UTC and the user's zone: added to go from UTC to local time,
			// subtracted to go back.
			int timeZone = dbHelper.GetTimeZone();

			DateTime userNow = DateTime.UtcNow.AddMinutes(timeZone);

			DateTime from;
			DateTime till;

			// The requested day is read as local midnight and moved to UTC. With timeZone 180,
			// local midnight becomes 21:00 UTC of the previous day, and till, 24 hours later,
			// closes the window on exactly that local day.
			if (Request["from"] != null && TryParseDate(Request["from"], out from))
			{
				from = from.AddMinutes(-1 * timeZone);
			}
			else
			{
				from = new DateTime(userNow.Year, userNow.Month, userNow.Day).AddMinutes(-1 * timeZone);
			}
			till = from.AddDays(1);

			// Adding timeZone back restores local midnight before stepping a day, so the links
			// carry the local date in the yyyyMMdd form TryParseDate accepts.
			lnkPrevDay.NavigateUrl = "../pdawebmail.aspx?screen=calendar&from=" + from.AddMinutes(timeZone).AddDays(-1).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
			lnkPrevDay_bottom.NavigateUrl = "../pdawebmail.aspx?screen=calendar&from=" + from.AddMinutes(timeZone).AddDays(-1).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
			lnkNextDay.NavigateUrl = "../pdawebmail.aspx?screen=calendar&from=" + from.AddMinutes(timeZone).AddDays(1).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
			lnkNextDay_bottom.NavigateUrl = "../pdawebmail.aspx?screen=calendar&from=" + from.AddMinutes(timeZone).AddDays(1).ToString("yyyyMMdd", CultureInfo.InvariantCulture);

			lnkToday.NavigateUrl = "../pdawebmail.aspx?screen=calendar";

			lblCalendarDate.Text = string.Format("{0} {1} {2}",
					from.AddMinutes(timeZone).ToString("dd", CultureInfo.InvariantCulture),
					GetMonth(from.AddMinutes(timeZone)),
					from.AddMinutes(timeZone).ToString("yyyy", CultureInfo.InvariantCulture)
				);


			List<CalendarEvent> _events = dbHelper.SelectEventsByPeriod(
			   from,
			   till,
			   acct.IDUser.ToString(),
			   null);

			List<CalendarEvent> _repeatEvents = dbHelper.SelectRepeatEvents(
			   from,
			   till,
			   acct.IDUser.ToString(),
			   null);

			// Only repeating events flagged as having exceptions contribute ids, so only their
			// exception rows are fetched.
			List<string> tmpEventIdList = new List<string>();

			foreach (CalendarEvent _evt in _repeatEvents)
			{
				if (_evt.excluded)
					tmpEventIdList.Add(_evt.event_id.ToString());
			}

			List<CalendarEvent> _events_excluded = dbHelper.SelectExcludedEvents(
			   from,
			   till,
			   tmpEventIdList.ToArray()
			  );
			List<CalendarEvent> excluded_ = new List<CalendarEvent>();

			List<CalendarEvent> _repeatOccurrences = new List<CalendarEvent>();

			// Each matching exception row adds its occurrence number plus one to its parent's
			// excluded_occurences_numbers; for example, excluded_occurence 0 records 1. Rows not
			// marked deleted are also kept to be listed as events of their own. This runs before
			// the GetEventsSequence loop, so the numbers are already on each repeating event when
			// its occurrences are generated.
			if (_repeatEvents.Count > 0 && _events_excluded.Count > 0)
			{
				foreach (CalendarEvent _evt in _repeatEvents)
				{
					if (_evt.excluded)
					{
						foreach (CalendarEvent _exc in _events_excluded)
						{
							if (_exc.event_id == _evt.event_id)
							{
								_evt.excluded_occurences_numbers.Add(_exc.excluded_occurence + 1);
								if (!_exc.is_deleted)
									excluded_.Add(_exc);
							}
						}
					}
				}
			}

			foreach (CalendarEvent _evt in _repeatEvents)
			{
				_repeatOccurrences.AddRange(_evt.GetEventsSequence(from, till));
			}

			_events.AddRange(_repeatOccurrences);
			_events.AddRange(excluded_);

			_events.Sort(CalendarEvent.CompareEvents);

			// Maps calendar_id to a display color. Own calendars are read first, so a shared
			// calendar with the same id keeps the first color.
			Dictionary<int, string> dict = new Dictionary<int, string>();

			DataTable table = dbHelper.SelectCalendarsDTByUserId(acct.IDUser.ToString());
			DataTable table_sh = dbHelper.SelectSharedCalendars(acct.IDUser.ToString(), true);

			if (table != null)
			{
				foreach (DataRow row in table.Rows)
				{

					if (!dict.ContainsKey(Convert.ToInt32(row["calendar_id"])))
						dict.Add(Convert.ToInt32(row["calendar_id"]), getNumberOfColor(Convert.ToInt32(row["calendar_color"])));
				}
			}

			if (table_sh != null)
			{
				foreach (DataRow row in table_sh.Rows)
				{

					if (!dict.ContainsKey(Convert.ToInt32(row["calendar_id"])))
						dict.Add(Convert.ToInt32(row["calendar_id"]), getNumberOfColor(Convert.ToInt32(row["calendar_color"])));
				}
			}

			// Times move from UTC to local time for display; an event whose calendar is in neither
			// table is drawn in black.
			if (_events != null)
			{
				foreach (CalendarEvent obj in _events)
				{
					obj.event_timefrom = obj.event_timefrom.AddMinutes(timeZone);
					obj.event_timetill = obj.event_timetill.AddMinutes(timeZone);
					obj.color = (dict.ContainsKey(obj.calendar_id)) ? dict[obj.calendar_id] : "#000000";
				}
			}

			rptCalEvenList.DataSource = _events;

			// The row handler is attached before DataBind so it fires for every row. With no
			// events the empty-day message is shown instead.
			if (_events != null && _events.Count > 0)
			{
				rptCalEvenList.ItemDataBound += new RepeaterItemEventHandler(rptCalEvenList_ItemDataBound);
				rptCalEvenList.DataBind();

				divNoItem.Visible = false;

			}
			else
			{
				divNoItem.Visible = true;
				lblNoItem.Text = _resMan.GetString("CalendarEventNullLine");
			}
		}

		/// <summary>
		/// Accepts only an eight-character string split 4-2-2 into year, month and day, with the
		/// month 1 to 12 and the day 1 to 31. Any other length or a non-numeric part returns false,
		/// with refDate set to default(DateTime).
		/// </summary>
		private bool TryParseDate(string _date, out DateTime refDate)
		{
			int year = 0;
			int month = 0;
			int day = 0;

			bool _result = true;

			if (_date.Length == 8)
			{
				_result &= int.TryParse(_date.Substring(0, 4), out year);
				_result &= int.TryParse(_date.Substring(4, 2), out month);
				_result &= int.TryParse(_date.Substring(6, 2), out day);

				_result = _result && (year > 0);
				_result = _result && (month > 0 && month <= 12);
				_result = _result && (day > 0 && day <= 31);
			}
			else
			{
				_result = false;
			}

			if (_result)
			{
				refDate = new DateTime(year, month, day);
			}
			else refDate = default(DateTime);

			return _result;
		}

		/// <summary>
		/// Fills one repeater row from a CalendarEvent whose times Page_Load has already shifted to
		/// local time.
		/// </summary>
		protected void rptCalEvenList_ItemDataBound(Object sender, RepeaterItemEventArgs e)
		{
			Label lbl = (Label)e.Item.FindControl("lblEventTime");
			HyperLink hlk = (HyperLink)e.Item.FindControl("hlkEvent");

			// The user's 12- or 24-hour setting picks the pattern; with the invariant culture,
			// "tt" renders AM or PM.
			string timeFormat = (acct.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F12) ? "hh:mm tt" : "HH:mm";
			string dateTimeFormat = (acct.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F12) ? "dd MMM yyyy hh:mm tt" : "dd MMM yyyy HH:mm";

			CalendarEvent evt = (CalendarEvent)e.Item.DataItem;

			// Start and end on the same calendar day show times only; an event crossing midnight
			// shows the date on both ends.
			if (evt.event_timefrom.Day == evt.event_timetill.Day
				&& evt.event_timefrom.Month == evt.event_timetill.Month
				&& evt.event_timefrom.Year == evt.event_timetill.Year)
			{
				lbl.Text = string.Format("{0} - {1}"
				   , evt.event_timefrom.ToString(timeFormat, CultureInfo.InvariantCulture)
				   , evt.event_timetill.ToString(timeFormat, CultureInfo.InvariantCulture)
				   );
			}
			else
			{
				lbl.Text = string.Format("{0} - {1}"
				   , evt.event_timefrom.ToString(dateTimeFormat, CultureInfo.InvariantCulture)
				   , evt.event_timetill.ToString(dateTimeFormat, CultureInfo.InvariantCulture)
				   );
			}

			// The raw "from" value is passed on so the event screen rebuilds the same day's list;
			// it is omitted when this page is showing today.
			string date = ((Request["from"] != null) ? Request["from"] : string.Empty);

			hlk.NavigateUrl = "../pdawebmail.aspx?screen=event&event_id=" + evt.event_id.ToString()
				+ "&occurence=" + evt.current_occurence
				+ ((string.IsNullOrEmpty(date)) ? "" : "&from=" + date);

			hlk.Text = Server.HtmlEncode(evt.event_name);
			hlk.Style["color"] = evt.color;
		}

		/// <summary>
		/// DateTime months are always 1 to 12, so the default branch serves only January.
		/// </summary>
		private string GetMonth(DateTime dt)
		{
			switch (dt.Month)
			{
				case 2:
					return _resMan.GetString("ShortMonthFebruary");
				case 3:
					return _resMan.GetString("ShortMonthMarch");
				case 4:
					return _resMan.GetString("ShortMonthApril");
				case 5:
					return _resMan.GetString("ShortMonthMay");
				case 6:
					return _resMan.GetString("ShortMonthJune");
				case 7:
					return _resMan.GetString("ShortMonthJuly");
				case 8:
					return _resMan.GetString("ShortMonthAugust");
				case 9:
					return _resMan.GetString("ShortMonthSeptember");
				case 10:
					return _resMan.GetString("ShortMonthOctober");
				case 11:
					return _resMan.GetString("ShortMonthNovember");
				case 12:
					return _resMan.GetString("ShortMonthDecember");
				default:
					return _resMan.GetString("ShortMonthJanuary");
			}
		}

		/// <summary>
		/// Turns a stored calendar color id into a hex color string. Ids 1 to 12 and 15 have their
		/// own entries; any other id gets the same value as id 1.
		/// </summary>
		public string getNumberOfColor(int color_id)
		{
			string color = string.Empty;
			switch (color_id)
			{
				case 1:
					color = "#ef9554";
					break;

				case 2:
					color = "#f58787";
					break;

				case 3:
					color = "#6fd0ce";
					break;

				case 4:
					color = "#90bbe0";
					break;

				case 5:
					color = "#baa2f3";
					break;

				case 6:
					color = "#f68bcd";
					break;

				case 7:
					color = "#d987da";
					break;

				case 8:
					color = "#4affb8";
					break;

				case 9:
					color = "#9f9fff";
					break;

				case 10:
					color = "#5cc9c9";
					break;

				case 11:
					color = "#76cb76";
					break;

				case 12:
					color = "#aec9c9";
					break;

				case 15:
					color = "#797979";
					break;

				default:
					color = "#ef9554";
					break;
			}

			return color;
		}


		#region Web Form Designer generated code
		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{

		}
		#endregion
	}
}
