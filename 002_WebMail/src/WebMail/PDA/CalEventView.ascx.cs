/*
 * Shows one occurrence of a calendar event, chosen by the event_id and occurence query values,
 * with links to the occurrences before and after it on the same day and back to that day's list.
 * The day is taken from "from", or is today, and shifted to UTC by the stored offset, as in the
 * day list. One-off events, generated occurrences of repeating events and their kept exceptions
 * are merged and sorted, and the requested occurrence is found in that list. Its calendar name and
 * color, subject, text and local time range are then filled in. A missing or non-numeric
 * identifier, or an occurrence absent from that day, redirects to the calendar screen.
 */
using System;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Globalization;
using Calendar_NET;

namespace WebMail.PDA
{
    public class CalEventView : System.Web.UI.UserControl
    {
        protected Account acct;
        protected WebmailResourceManager _resMan;
        protected HyperLink hlkPrevEvent;
        protected HyperLink hlkNextEvent;
        protected Label lblCalendarName;
        protected Label lblEventTime;
        protected Label lblEventSubject;
        protected HtmlGenericControl divMessage;
        protected HyperLink hlkBack;

        protected void Page_Load(object sender, EventArgs e)
        {
            // Every query below needs the session account; the single-argument Response.Redirect
            // ends the request when it is missing.
            acct = (Account)Session["account"];
            if (acct == null)
            {
                Response.Redirect("default.aspx?error=1");
            }

            _resMan = new WebmailResourceManagerCreator().CreateResourceManager();
            hlkPrevEvent.Text = _resMan.GetString("Prev");
            hlkNextEvent.Text = _resMan.GetString("Next");
            hlkBack.Text = _resMan.GetString("Back");

            // Both identifiers are required; a missing one, or one int.TryParse rejects, sends the
            // user to the calendar screen and ends the request.
            if (Request["event_id"] == null || Request["occurence"] == null)
            {
                Response.Redirect("pdawebmail.aspx?screen=calendar");
            }
            int eventId = -1;
            int occurence = -1;

            if (!int.TryParse(Request["event_id"], out eventId)
                || !int.TryParse(Request["occurence"], out occurence))
            {
                Response.Redirect("pdawebmail.aspx?screen=calendar");
            }

            DBHelper dbHelper = new DBHelper();
            dbHelper._userid = acct.IDUser;

            int timeZone = dbHelper.GetTimeZone();

            DateTime userNow = DateTime.UtcNow.AddMinutes(timeZone);

            DateTime from;
            DateTime till;

            // The requested local day becomes a UTC window. With timeZone 180, local midnight is
            // 21:00 UTC of the previous day, and till is 24 hours later.
            if (Request["from"] != null && TryParseDate(Request["from"], out from))
            {
                from = from.AddMinutes(-1 * timeZone);
            }
            else
            {
                from = new DateTime(userNow.Year, userNow.Month, userNow.Day).AddMinutes(-1 * timeZone);
            }
            till = from.AddDays(1);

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

            List<string> tmpEventIdList = new List<string>();

            // Only repeating events flagged as having exceptions contribute ids, so only their
            // exception rows are fetched.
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

            // A matching exception row adds its occurrence number plus one to the parent's
            // excluded_occurences_numbers; for example, excluded_occurence 0 records 1. Rows not
            // marked deleted are also kept as events of their own. This runs before
            // GetEventsSequence is called below, so the numbers are already on each repeating
            // event when its occurrences are generated.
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

            // The sorted list defines neighbors. Prev and next are the entries just before and
            // after the match, so the links step through the same order the day list shows.
            _events.Sort(CalendarEvent.CompareEvents);

            CalendarEvent previous_event = null, current_event = null, next_event = null;

            // The loop does not stop at a match, so if two entries share the id and occurrence
            // number, the last one sets all three variables. At the first or last index the
            // matching neighbor stays null.
            for (int i = 0; i < _events.Count; i++)
            {
                if (_events[i].event_id == eventId && _events[i].current_occurence == occurence)
                {
                    current_event = _events[i];

                    if (i > 0)
                        previous_event = _events[i - 1];

                    if (i + 1 < _events.Count)
                        next_event = _events[i + 1];
                }
            }

            if (current_event != null)
            {
                // With no calendar row the label is black and its text is left unset. Otherwise
                // the color comes from the same id-to-color table the day list uses, and the name
                // goes through Utils.ConvertFromDBString.
                DataTable dt = dbHelper.SelectCalendarsByCalId(current_event.calendar_id.ToString());

                if (dt.Rows.Count == 0)
                {
                    lblCalendarName.Style["color"] = "#000000";
                }
                else
                {
                    lblCalendarName.Style["color"] = getNumberOfColor(Convert.ToInt32(dt.Rows[0]["calendar_color"]));
                    lblCalendarName.Text = Utils.ConvertFromDBString(null, dt.Rows[0]["calendar_name"].ToString());
                }

                // Only the shown event is moved to local time; the neighbors contribute just their
                // ids and occurrence numbers.
                current_event.event_timefrom = current_event.event_timefrom.AddMinutes(timeZone);
                current_event.event_timetill = current_event.event_timetill.AddMinutes(timeZone);

                // The subject is HTML-encoded explicitly; the body is set through InnerText, which
                // HtmlGenericControl encodes when it renders.
                lblEventSubject.Text = Server.HtmlEncode(current_event.event_name);
                divMessage.InnerText = current_event.event_text;

                // The user's 12- or 24-hour setting picks the pattern; with the invariant culture,
                // "tt" renders AM or PM.
                string timeFormat = (acct.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F12) ? "hh:mm tt" : "HH:mm";
                string dateTimeFormat = (acct.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F12) ? "dd MMM yyyy hh:mm tt" : "dd MMM yyyy HH:mm";

                // Start and end on the same calendar day show times only; an event crossing
                // midnight shows the date on both ends.
                if (current_event.event_timefrom.Day == current_event.event_timetill.Day
                    && current_event.event_timefrom.Month == current_event.event_timetill.Month
                    && current_event.event_timefrom.Year == current_event.event_timetill.Year)
                {
                    lblEventTime.Text = string.Format("{0} - {1}"
                                                        , current_event.event_timefrom.ToString(timeFormat, CultureInfo.InvariantCulture)
                                                        , current_event.event_timetill.ToString(timeFormat, CultureInfo.InvariantCulture));
                }
                else
                {
                    lblEventTime.Text = string.Format("{0} - {1}"
                                                        , current_event.event_timefrom.ToString(dateTimeFormat, CultureInfo.InvariantCulture)
                                                        , current_event.event_timetill.ToString(dateTimeFormat, CultureInfo.InvariantCulture));
                }
            }
            else
            {
                // An id and occurrence pair not found among the day's events returns the user to
                // the calendar screen.
                Response.Redirect("pdawebmail.aspx?screen=calendar");
            }

            // Neighbor links carry the same local day in "from", so the next view rebuilds the
            // same list and can find its event. A missing neighbor hides its link.
            if (previous_event != null)
                hlkPrevEvent.NavigateUrl = "../pdawebmail.aspx?screen=event&event_id=" + previous_event.event_id.ToString()
                    + "&occurence=" + previous_event.current_occurence.ToString()
                    + "&from=" + from.AddMinutes(timeZone).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            else
                hlkPrevEvent.Visible = false;

            if (next_event != null)
                hlkNextEvent.NavigateUrl = "../pdawebmail.aspx?screen=event&event_id=" + next_event.event_id.ToString()
                    + "&occurence=" + next_event.current_occurence.ToString()
                    + "&from=" + from.AddMinutes(timeZone).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            else
                hlkNextEvent.Visible = false;

            // Adding timeZone back restores local midnight, so the list reopens on the day this
            // event was found in.
            hlkBack.NavigateUrl = "../pdawebmail.aspx?screen=calendar&from=" + from.AddMinutes(timeZone).ToString("yyyyMMdd", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Accepts only an eight-character string split 4-2-2 into year, month and day, with the
        /// month 1 to 12 and the day 1 to 31. Any other length or a non-numeric part returns false.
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

            refDate = _result ? new DateTime(year, month, day) : default(DateTime);

            return _result;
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
        #endregion
    }
}
