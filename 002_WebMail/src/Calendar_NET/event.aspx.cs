/*
 * Lets an invited attendee view an event and record a yes, no or maybe response, using an
 * appointment ID and hash from the query string. Page_Load loads the appointment, saves a new
 * status if one was passed, and copies event and calendar details into _eventInfo. It also builds
 * an HTML list of attendees and assembles _result as an HTML card. Any failure sets an error code,
 * and _result then becomes an access-denied block instead. createRespondLinks builds links back to
 * this same page with a status parameter, so clicking one goes through Page_Load again and saves
 * that choice.
 */
using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using WebMail;
using System.Collections.Generic;

namespace Calendar_NET
{
    public class _event : System.Web.UI.Page
    {
        protected int _appointmentID;
        /// <summary>
        /// Holds the requested status at first, then the appointment's stored status, so the
        /// respond links always reflect the saved value.
        /// </summary>
        protected int _status;
        protected string _hash = string.Empty;		
        /// <summary>
        /// HTML built by Page_Load: the event card when every step succeeded, otherwise the
        /// access-denied block.
        /// </summary>
        protected string _result = string.Empty;
        protected EventInfo _eventInfo = new EventInfo();

        protected void Page_Load(object sender, EventArgs e)
        {
            // Stays 0 only if every step succeeds. Any nonzero code selects the access-denied
            // output, and a later failure overwrites an earlier code.
            int error = 0; 
            string attendeeList = string.Empty;
            if (Request["appointmentId"] != null && Request["hash"] != null)
            {
                _appointmentID = Convert.ToInt32(Request["appointmentId"]);
                _hash = Request["hash"].ToString().Trim();
                // A missing status reads as 0, which means nothing is saved and the page only
                // displays.
                _status = Request["status"] != null ? Convert.ToInt32(Request["status"]) : 0;
                
                try
                {
                    // The lookup uses both the ID and the hash, so a hash that does not match
                    // gives null and leads to ErrorGettingAppointment.
                    Appointment appointment = Appointment.Load(_appointmentID, _hash);
                    if (appointment != null)
                    {
                        // Only a positive status is written. For example, status=2 is cast to
                        // AppointmentStatusEnum and saved before the details are read.
                        if (_status > 0)
                        {
                            try
                            {
                                if (appointment != null)
                                {
                                    appointment.Status = (AppointmentStatusEnum)_status;
                                    appointment.Save();
                                }
                            }
                            catch (Exception ex)
                            {
                                Log.WriteException(ex);
                                // Loading the details continues after a failed save, but because
                                // error is now nonzero the page still renders access denied.
                                error = (int)ErrorCodes.ErrorUpdateAppointment;
                            }
                        }
                        
                        Calendar calendar = Calendar.Load(appointment.ParentEvent.CalendarID);

                        _eventInfo.AppointmentID = _appointmentID;
                        // A missing calendar falls back to color 0 and the name "Calendar" instead
                        // of failing.
                        _eventInfo.CalendarColor = (calendar != null) ? calendar.CalendarColor : 0;
                        _eventInfo.CalendarName = (calendar != null) ? calendar.CalendarName : "Calendar";
                        // Only the start time is formatted for display. The end time is not used
                        // on this path.
                        _eventInfo.EventDateString = Appointment.FormatDateForMail(appointment.ParentEvent.EventTimeFrom);
                        _eventInfo.EventName = appointment.ParentEvent.EventName;
                        _eventInfo.EventOwnerEmail = appointment.ParentEvent.OwnerEmail;
                        _eventInfo.EventText = appointment.ParentEvent.EventText;
                        _eventInfo.Hash = appointment.Hash;
						
                        // Reading the status back after a possible save keeps the highlighted
                        // response in step with what the appointment holds.
                        _status = (int)appointment.Status;

                        try
                        {
                            List<Appointment> list = Appointment.LoadAllForEvent(appointment.ParentEvent.EventID, -1);

                            StringBuilder sb = new StringBuilder();

                            foreach (Appointment app in list)
                            {
                                // Each attendee email is HTML-encoded before it goes into a list
                                // item. The event owner is added separately in the card as
                                // organizer.
                                sb.AppendFormat(@"
<li>
	&#x2022; {0}
</li>", HttpUtility.HtmlEncode(app.Email));
                            }

                            attendeeList = sb.ToString();
                            
                        }
                        catch (Exception ex)
                        {
                            Log.WriteException(ex);
                            // A failure while listing attendees also switches the output to access
                            // denied, even though the appointment itself loaded.
                            error = (int)ErrorCodes.ErrorGettingAllAppointments;
                        }
                    }
                    else
                    {
                        error = (int)ErrorCodes.ErrorGettingAppointment;
                    }
                }
                catch (Exception ex)
                {
                    Log.WriteException(ex);
                    error = (int)ErrorCodes.ErrorGettingAppointment;
                }
            }
            else
            {
                // Reached when appointmentId or hash is absent. Status alone is optional.
                error = (int)ErrorCodes.IncorrectUrl;
            }
            if (error == 0)
            {
                WebmailResourceManager rm = (new WebmailResourceManagerCreator()).CreateResourceManager();
                // Request.Path has no query string, so the links are rebuilt from the path plus
                // the appointment ID and hash. For example, path /event.aspx, ID 15 and hash abc
                // give /event.aspx?appointmentId=15&hash=abc.
                string commonLink = Request.Path;

                string queryString = commonLink + "?appointmentId=" + _eventInfo.AppointmentID + "&hash=" + _eventInfo.Hash;

                // The stored status is cast to Statuses. A value outside 1–3, such as 0 for no
                // reply yet, falls to the default branch, which offers all three choices.
                string respondLinks = createRespondLinks(queryString, (Statuses)_status);

                // User-entered text is HTML-encoded here. EventDateString and the resource strings
                // are inserted as they are, and attendeeList was already encoded when it was
                // built. CalendarColor becomes part of a CSS class name, eventcontainer_N.
                _result = "\r\n<div style=\"border:1px solid #ccc;background:#fff; width:600px;\">"
                    + "\r\n\t<table cellpadding=\"8\" cellspacing=\"0\" border=\"0\" width=\"100%\" style=\"font:normal 13px Arial,Sans-serif; color:#222;\">"
                    + "\r\n\t\t<tr>"
                    + "\r\n\t\t\t<td colspan=\"2\" valign=\"top\">"
                    + "\r\n\t\t\t\t<h3 style=\"padding:0 0 6px 0;margin:0;font:bold 16px Arial,Sans-serif;\">" + HttpUtility.HtmlEncode(_eventInfo.EventName) + "</h3>"
                    + "\r\n\t\t\t</td>"
                    + "\r\n\t\t\t<td valign=\"top\" align=\"right\">"
                    + "\r\n\t\t\t\t<a href=\"" + HttpUtility.HtmlAttributeEncode(queryString) + "\" style=\"font-weight:bold;color:#20c;white-space:nowrap\">" + rm.GetString("AppointmentMoreInfo") + " &raquo;</a>"
                    + "\r\n\t\t\t</td>"
                    + "\r\n\t\t</tr>"
                    + "\r\n\t\t<tr>"
                    + "\r\n\t\t\t<td width=\"10%\" style=\"white-space:nowrap;font:normal 13px Arial,Sans-serif; color:#888;\" valign=\"top\">" + rm.GetString("AppointmentEventWhen") + "</td>"
                    + "\r\n\t\t\t<td width=\"75%\" style=\"font:normal 13px Arial,Sans-serif; color:#222;\" valign=\"top\">" + _eventInfo.EventDateString + "</td>"
                    + "\r\n\t\t\t<td width=\"15%\"></td>"
                    + "\r\n\t\t</tr>"
                    + "\r\n\t\t<tr>"
                    + "\r\n\t\t\t<td style=\"white-space:nowrap;font:normal 13px Arial,Sans-serif; color:#888;\" valign=\"top\">" + rm.GetString("Calendar") + "</td>"
                    + "\r\n\t\t\t<td style=\"font:normal 13px Arial,Sans-serif; color:#222;\" valign=\"top\">" + HttpUtility.HtmlEncode(_eventInfo.CalendarName) + "</td>"
                    + "\r\n\t\t\t<td></td>"
                    + "\r\n\t\t</tr>"
                    + "\r\n\t\t<tr>"
                    + "\r\n\t\t\t<td style=\"white-space:nowrap;font:normal 13px Arial,Sans-serif; color:#888;\" valign=\"top\">" + rm.GetString("AppointmentEventParticipants") + "</td>"
                    + "\r\n\t\t\t<td style=\"font:normal 13px Arial,Sans-serif; color:#222;\" valign=\"top\">"
                    + "\r\n\t\t\t\t<ul style=\"list-style-type:none;margin:0px; padding:0px;\">"
                    + "\r\n\t\t\t\t\t<li>"
                    + "\r\n\t\t\t\t\t\t&#x2022; " + HttpUtility.HtmlEncode(_eventInfo.EventOwnerEmail) + " <span style=\"white-space:nowrap;font:normal 13px Arial,Sans-serif; color:#888;\">&ndash; " + rm.GetString("AppointmentOrganizer") + "</span>"
                    + "\r\n\t\t\t\t\t</li>"
                    + "\r\n\t\t\t\t\t" + attendeeList
                    + "\r\n\t\t\t\t</ul>"
                    + "\r\n\t\t\t</td>"
                    + "\r\n\t\t\t<td></td>"
                    + "\r\n\t\t</tr>"
                    + "\r\n\t\t<tr>"
                    + "\r\n\t\t\t<td style=\"white-space:nowrap;font:normal 13px Arial,Sans-serif; color:#888;\" valign=\"top\">" + rm.GetString("AppointmentEventDescription") + "</td>"
                    + "\r\n\t\t\t<td style=\"font:normal 13px Arial,Sans-serif; color:#222;\" valign=\"top\">" + HttpUtility.HtmlEncode(_eventInfo.EventText) + "</td>"
                    + "\r\n\t\t\t<td></td>"
                    + "\r\n\t\t</tr>"
                    + "\r\n\t\t<tr>"
                    + "\r\n\t\t\t<td colspan=\"3\" id=\"respond\" class=\"eventcontainer_" + _eventInfo.CalendarColor + "\">"
					+ "\r\n\t\t\t\t" + respondLinks
                    + "\r\n\t\t\t</td>"
                    + "\r\n\t\t</tr>"
                    + "\r\n\t</table>"
                    + "\r\n</div>";
            }
			else
			{
				// The same generic block is shown for every error code. The specific code is not
				// written into the HTML.
				_result = "\r\n<div style=\"border:1px solid #f58787; background:#fff;\">"
					+ "\r\n\t<table cellpadding=\"8\" cellspacing=\"8\" border=\"0\" width=\"100%\" style=\"font:normal 13px Arial,Sans-serif; color:#222;\">"
					+ "\r\n\t\t<tr>"
					+ "\r\n\t\t\t<td colspan=\"3\" style=\"vertical-align:top; text-align:center; height:28px; padding:6px 10px 0px 0px;line-height:1.4; font-weight:bold; border:1px solid #f58787;background:#ff9797;\">"
					+ "\r\n\t\t\t\t<h3 style=\"padding:0 0 6px 0;margin:0;font:bold 16px Arial,Sans-serif;\">ACCESS DENIED</h3>"
					+ "\r\n\t\t\t</td>"
					+ "\r\n\t\t</tr>"
					+ "\r\n\t</table>"
					+ "\r\n</div>";
			}
        }

        protected string formatDateForMail(DateTime date)
        {
            return Appointment.FormatDateForMail(date);
        }

        /// <summary>
        /// These numbers are what the respond links send as status. At load time the same int is
        /// cast to AppointmentStatusEnum, so the two enums share numeric meaning.
        /// </summary>
        public enum Statuses
        {
            Yes = 1,
            No = 2,
            Maybe = 3
        };

        /// <summary>
        /// The display values that Page_Load collects for one appointment before the HTML is built.
        /// </summary>
        public struct EventInfo
        {
            public int AppointmentID;
            public string Hash;
            public string EventName;
            public string EventDateString;
            public string CalendarName;
            public string EventOwnerEmail;
            public string EventText;
            public int CalendarColor;
        }

        /// <summary>
        /// Shows the current response label plus links to the other choices, each made by appending
        /// &amp;status=N to the encoded URL. For example, with Yes it shows the Yes label and links
        /// to Maybe (3) and No (2), leaving the third span empty.
        /// </summary>
        protected string createRespondLinks(string url, Statuses status)
        {
            WebmailResourceManager rm = (new WebmailResourceManagerCreator()).CreateResourceManager();
            
            // The URL is encoded once for use inside href. The &status= suffixes are added after
            // encoding, so they are not encoded again.
            url = HttpUtility.HtmlAttributeEncode(url);

            string res = string.Empty;

            string currentStatusStr = string.Empty;
            string linkFirst = string.Empty;
            string linkSecond = string.Empty;
            string linkThird = string.Empty;

            switch (status)
            {
                case Statuses.Yes:
                    currentStatusStr = rm.GetString("AppointmentRespondYes");
                    linkFirst = string.Format("<a href=\"{0}&status=3\">{1}</a>", url, rm.GetString("AppointmentRespondMaybe"));
                    linkSecond = string.Format("<a href=\"{0}&status=2\">{1}</a>", url, rm.GetString("AppointmentRespondNo"));
                    break;
                case Statuses.No:
                    currentStatusStr = rm.GetString("AppointmentRespondNo");
                    linkFirst = string.Format("<a href=\"{0}&status=1\">{1}</a>", url, rm.GetString("AppointmentRespondYes"));
                    linkSecond = string.Format("<a href=\"{0}&status=3\">{1}</a>", url, rm.GetString("AppointmentRespondMaybe"));
                    break;
                case Statuses.Maybe:
                    currentStatusStr = rm.GetString("AppointmentRespondMaybe");
                    linkFirst = string.Format("<a href=\"{0}&status=1\">{1}</a>", url, rm.GetString("AppointmentRespondYes"));
                    linkSecond = string.Format("<a href=\"{0}&status=2\">{1}</a>", url, rm.GetString("AppointmentRespondNo"));
                    break;
                default:
                    currentStatusStr = rm.GetString("AppointmentHaventRespond");
                    linkFirst = string.Format("<a href=\"{0}&status=1\">{1}</a>", url, rm.GetString("AppointmentRespondYes"));
                    linkSecond = string.Format("<a href=\"{0}&status=3\">{1}</a>", url, rm.GetString("AppointmentRespondMaybe"));
                    linkThird = string.Format("<a href=\"{0}&status=2\">{1}</a>", url, rm.GetString("AppointmentRespondNo"));
                    break;
            }

            // All four spans are always emitted. linkThird is filled only in the no-response case.
            res = string.Format(@"
					<div id=""currentRespond"">{0}</div>
					<span class=""respond_change"">{1}</span>
					<span class=""respond_change"">{2}</span>
					<span class=""respond_change"">{3}</span>", currentStatusStr, linkFirst, linkSecond, linkThird);
            return res;
        }

        /// <summary>
        /// Joins the formatted start and end dates. If the text before the first comma matches in
        /// both, only the part of the end date after ", " is appended. For example, "Day, 10:00"
        /// and "Day, 11:00" give "Day, 10:00 - 11:00".
        /// </summary>
        protected string createEventDateString(DateTime dateFrom, DateTime dateTill)
        {
            string res = string.Empty;
            string sdateFrom = formatDateForMail(dateFrom);
            string sdateTill = formatDateForMail(dateTill);

            // Requires each formatted date to contain a comma. Otherwise IndexOf returns -1 and
            // Substring throws.
            string strDayFrom = sdateFrom.Substring(0, sdateFrom.IndexOf(','));
            string strDayTill = sdateTill.Substring(0, sdateTill.IndexOf(','));

            res = sdateFrom + " - ";

            if (strDayFrom == strDayTill)
            {
                // The +2 skips the comma and the space after it, so only the time part of the end
                // date is kept.
                string strTimeTill = sdateTill.Substring(sdateTill.IndexOf(',') + 2);
                res += strTimeTill;
            }
            else
            {
                res += sdateTill;
            }

            return res;
        }        
    }
}
