/*
 * Represents one invitation of an email address to a calendar event and keeps it as a database row
 * through DBHelper. Static factories insert new rows, generating a random hex hash when none is
 * given, or rebuild objects from DataRows selected by event, events, user, email or id plus hash,
 * while Save and Delete write changes back. ParentEvent loads the owning event on first use and
 * caches it, and the mail methods rely on it: Send builds a subject, HTML and plain bodies listing
 * every participant, wraps them with an iCalendar REQUEST part and an .ics attachment into a
 * MailBee message, and sends that through the account's SMTP. ToJson and GetJsonSubCollection turn
 * appointments into nested ordered dictionaries grouped by event id.
 */
using System;
using System.Web;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Text;
using System.Threading;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Globalization;
using System.Security.Cryptography;

namespace Calendar_NET
{
	/// <summary>
	/// Summary description for Appointment
	/// </summary>	
	public class Appointment
	{		
		#region fields
		
		private int _id_appointment;
		private int _id_event;
		/// <summary>
		/// Stays 0 only on objects never created or parsed; Create stores -1 instead of 0 when the
		/// email matches no user.
		/// </summary>
		private int _id_user = 0;
		private string _email = string.Empty;
		private byte _access_type;
		private AppointmentStatusEnum _status;
		/// <summary>
		/// Token that, together with the appointment id, forms the response link built by GetUrl;
		/// Create fills it with 32 lowercase hex characters when the caller gives none.
		/// </summary>
		private string _hash = string.Empty;
		#endregion

		#region properties

		public int IDAppointment
		{
			get { return _id_appointment; }
		}
		public int IDEvent
		{
			get { return _id_event; }
			set { _id_event = value; }
		}
		public int IDUser
		{
			get { return _id_user; }
			set { _id_user = value; }
		}
		public string Email
		{
			get { return _email; }
			set { _email = value; }
		}
		public byte AccessType
		{
			get { return _access_type; }
			set { _access_type = value; }
		}
		public AppointmentStatusEnum Status
		{
			get { return _status; }
			set { _status = value; }
		}
		public string Hash
		{
			get { return _hash; }
			set { _hash = value; }
		}
		private Event _parentEvent = null;
		/// <summary>
		/// Loads the event by _id_event on first access and returns the cached object afterwards,
		/// so the mail-building methods share one load per instance.
		/// </summary>
		public Event ParentEvent
		{
			get
			{
				if (_parentEvent == null)
				{
					_parentEvent = Event.Load(_id_event);
				}

				return _parentEvent;
			}
		}

		#endregion

		#region constructor
		/// <summary>
		/// Private so that instances only come from Create or Parse, each of which fills every
		/// field.
		/// </summary>
		private Appointment()
		{
		}
		#endregion
	
		#region factory methods
		/// <summary>
		/// Inserts the row first and only then fills the object, so the returned appointment always
		/// carries the database id; returns null when the user lookup gives a negative id.
		/// </summary>
		public static Appointment Create(int id_event, string email, byte access_type, AppointmentStatusEnum status, string hash)
		{
			DBHelper dbHelper = new DBHelper();

			int id_user = dbHelper.GetUserIDForNonMultipleAccountsByEmail(email);

			Appointment res = null;
			if (id_user >= 0)
			{
				// Maps the lookup result 0 to -1 before storing: a result of 7 stays 7, 0 becomes
				// -1, and -1 never reaches here because the check above returns null.
				id_user = (id_user > 0) ? id_user : -1;

				res = new Appointment();
				res._id_appointment = dbHelper.CreateAppoinment(id_event, id_user, email, access_type, (byte)status, hash);
				res._id_event = id_event;
				res._id_user = id_user;
				res._email = email;
				res._access_type = access_type;
				res._status = status;
				res._hash = hash;
			}

			return res;
		}
		/// <summary>
		/// Same as the overload above, but supplies a fresh random hash.
		/// </summary>
		public static Appointment Create(int id_event, string email, byte access_type, AppointmentStatusEnum status)
		{
			byte[] randomBytes = new byte[16];
			using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
			{
				rng.GetBytes(randomBytes);
			}
			// BitConverter writes bytes as dash-separated hex pairs, so 0x0A, 0xFF becomes "0A-FF"
			// and then "0aff"; 16 bytes always yield 32 characters.
			string hash = BitConverter.ToString(randomBytes).Replace("-", string.Empty).ToLowerInvariant();

			return Create(id_event, email, access_type, status, hash);
		}
		#endregion

		#region factory load methods

		/// <summary>
		/// Returns null for a null row; column values go through Convert, so a DBNull in a numeric
		/// column makes the conversion throw.
		/// </summary>
		public static Appointment Parse(DataRow dr)
		{
			Appointment res = null;

			if (dr != null)
			{
				res = new Appointment();
				res._id_appointment = Convert.ToInt32(dr["id_appointment"]);
				res._id_event = Convert.ToInt32(dr["id_event"]);
				res._id_user = Convert.ToInt32(dr["id_user"]);
				res._email = WebMail.Utils.ConvertFromDBString(null, Convert.ToString(dr["email"]));
				res._access_type = Convert.ToByte(dr["access_type"]);
				// The stored byte is cast straight to the enum, without checking that it names a
				// defined member.
				res._status = (AppointmentStatusEnum)Convert.ToByte(dr["status"]);
				res._hash = Convert.ToString(dr["hash"]);
			}

			return res;
		}
		public static List<Appointment> LoadAllForEvent(int id_event, int id_user)
		{
			List<Appointment> result = new List<Appointment>();

			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectAppointments(id_event, id_user);

			foreach (DataRow dr in dt.Rows)
			{
				result.Add(Parse(dr));
			}

			return result;
		}
		public static List<Appointment> LoadAllForEvents(int[] id_events, int id_user)
		{
			List<Appointment> result = new List<Appointment>();

			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectAppointments(id_events, id_user);

			foreach (DataRow dr in dt.Rows)
			{
				result.Add(Parse(dr));
			}

			return result;
		}
		public static List<Appointment> LoadAllForUser(int id_user)
		{
			List<Appointment> result = new List<Appointment>();

			DBHelper dbHelper = new DBHelper();
			// Passes -1 as the event id, the same value DeleteAllForUser uses for its event
			// argument.
			DataTable dt = dbHelper.SelectAppointments(-1, id_user);

			foreach (DataRow dr in dt.Rows)
			{
				result.Add(Parse(dr));
			}

			return result;
		}
		/// <summary>
		/// Only the first matching row is parsed; an empty result gives null.
		/// </summary>
		public static Appointment Load(string email, int id_event, int id_user)
		{
			Appointment appointment = null;

			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectAppointment(email, id_event, id_user);
			if (dt.Rows != null && dt.Rows.Count > 0)
			{
				appointment = Parse(dt.Rows[0]);
			}

			return appointment;
		}
		/// <summary>
		/// Looks up by the id and hash pair that GetUrl puts into the response link; returns null
		/// when no row matches.
		/// </summary>
		public static Appointment Load(int id, string hash)
		{
			Appointment appointment = null;

			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectAppointment(id, hash);
			if (dt.Rows != null && dt.Rows.Count > 0)
			{
				appointment = Parse(dt.Rows[0]);
			}

			return appointment;
		}
		#endregion

		#region factory save/delete methods

		/// <summary>
		/// Writes every field back, keyed by _id_appointment, so it is meant for objects that came
		/// from Create or the load methods.
		/// </summary>
		public void Save()
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.UpdateAppointment(_id_appointment, _id_event, _id_user, _email, _access_type, (byte)_status, _hash);
		}

		public void Delete()
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.DeleteAppointment(_id_appointment, _id_event);
		}

		public static void Delete(int id_appointment, int id_event)
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.DeleteAppointment(id_appointment, id_event);
		}

		/// <summary>
		/// Passes null for the first argument of DeleteAppointments, limiting the delete by event
		/// and user only.
		/// </summary>
		public static void DeleteAllForEvent(int id_event, int id_user)
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.DeleteAppointments(null, id_event, id_user);
		}

		/// <summary>
		/// Uses -1 for the event, mirroring LoadAllForUser.
		/// </summary>
		public static void DeleteAllForUser(int id_user)
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.DeleteAppointments(null, -1, id_user);
		}
		#endregion

		#region AppointmentMail methods

		/// <summary>
		/// The Date header uses local time, and a null or empty body leaves that body unset rather
		/// than blank.
		/// </summary>
		public MailBee.Mime.MailMessage GetMimeMessage(MailBee.Mime.EmailAddress from, MailBee.Mime.EmailAddressCollection to, string subject, string htmlBody, string plainBody)
		{
			MailBee.Mime.MailMessage result = new MailBee.Mime.MailMessage();

			result.From = from;
			result.To = to;
			result.Subject = subject;
			result.Date = DateTime.Now;
			result.Charset = "utf-8";

			if (!String.IsNullOrEmpty(htmlBody))
			{
				result.BodyHtmlText = htmlBody;
			}
			if (!String.IsNullOrEmpty(plainBody))
			{
				result.BodyPlainText = plainBody;
			}

			// The iCalendar text is added twice: inline as a text/calendar body part and again as
			// an invite.ics attachment encoded in Base64.
			string ics = GetICS(from, to);

			MailBee.Mime.TextBodyPart text = result.BodyParts.Add("text/calendar");
			text.Charset = "utf-8";
			// Raw7bit sends the calendar text without transfer encoding.
			text.TransferEncoding = MailBee.Mime.MailTransferEncoding.Raw7bit;
			text.Text = ics;

			result.Attachments.Add(System.Text.Encoding.UTF8.GetBytes(ics), "invite.ics", null, "text/calendar", null, MailBee.Mime.NewAttachmentOptions.None, MailBee.Mime.MailTransferEncoding.Base64);

			return result;
		}
		/// <summary>
		/// Loads the calendar and all participants of the event (-1 as user) so that both bodies
		/// list the same people.
		/// </summary>
		public MailBee.Mime.MailMessage GetMimeMessage(MailBee.Mime.EmailAddress from, MailBee.Mime.EmailAddressCollection to, string subject, AppointmentStateEnum state)
		{
			Calendar cld = Calendar.Load(ParentEvent.CalendarID);
			List<Appointment> participants = Appointment.LoadAllForEvent(_id_event, -1);

			return GetMimeMessage(from, to, subject, CreateAppointmentHtmlBody(cld, participants, from, state, ""), CreateAppointmentPlainBody(cld, participants, from, state, ""));
		}

		public void Send(WebMail.Account acct, AppointmentStateEnum state)
		{
			Calendar cld = Calendar.Load(ParentEvent.CalendarID);
			List<Appointment> participants = Appointment.LoadAllForEvent(_id_event, -1);
            // The subject uses the account's friendly name, while both bodies get the bare
            // address, so the organizer line in the bodies always shows the email.
            Send(acct, GetSubjectText(new MailBee.Mime.EmailAddress(acct.Email, acct.FriendlyName), state),
				CreateAppointmentHtmlBody(cld, participants, new MailBee.Mime.EmailAddress(acct.Email), state, ""), CreateAppointmentPlainBody(cld, participants, new MailBee.Mime.EmailAddress(acct.Email), state, ""));
		}

		/// <summary>
		/// The recipient is only this appointment's own address, and the sender is the account
		/// address without a display name.
		/// </summary>
		public void Send(WebMail.Account acct, string subject, string htmlBody, string plainBody)
		{
			MailBee.Mime.MailMessage msg = GetMimeMessage(new MailBee.Mime.EmailAddress(acct.Email), 
				new MailBee.Mime.EmailAddressCollection(_email), 
				subject, htmlBody, plainBody);
			Send(acct, msg);
		}
		/// <summary>
		/// Wraps the MIME message in a WebMailMessage for the account before handing it to the SMTP
		/// sender.
		/// </summary>
		public void Send(WebMail.Account acct, MailBee.Mime.MailMessage msg)
		{
			WebMail.WebMailMessage webMailMessage = new WebMail.WebMailMessage(acct);
			webMailMessage.Init(msg, false, null);
			WebMail.Smtp.SendMail(acct, webMailMessage);
		}

		#endregion

		#region MailFormat
		/// <summary>
		/// Shared by all instances; each GetICS call increments it with Interlocked and writes it
		/// into the UID.
		/// </summary>
		private static int iCalID = 1;

		/// <summary>
		/// Builds a single-event VCALENDAR with METHOD:REQUEST, every line ending in CRLF.
		/// </summary>
		public string GetICS(MailBee.Mime.EmailAddress organizer, MailBee.Mime.EmailAddressCollection attendees)
		{
			Event evt = this.ParentEvent;
			StringBuilder updateICS = new StringBuilder("BEGIN:VCALENDAR\r\n");
			updateICS.AppendFormat("PRODID://{0}//{1} {2}//\r\n", iCalConstants.WEBMAIL_DOMAIN, iCalConstants.ALLAVO_PRODUCT_NAME, "5");
			updateICS.Append("VERSION:2.0\r\n");
			updateICS.Append("CALSCALE:GREGORIAN\r\n");
			updateICS.Append("METHOD:REQUEST\r\n");
			updateICS.Append("BEGIN:VEVENT\r\n");
			// In the format string, T and Z are not format specifiers and are copied as literal
			// characters around the stored date and time.
			updateICS.AppendFormat("DTSTART:{0}\r\n", evt.EventTimeFrom.ToString("yyyyMMddTHHmmssZ"));
			updateICS.AppendFormat("DTEND:{0}\r\n", evt.EventTimeTill.ToString("yyyyMMddTHHmmssZ"));
			// The stamp is the current time converted to UTC.
			updateICS.AppendFormat("DTSTAMP:{0}\r\n", DateTime.Now.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"));
			// The display name goes through iCalendar.EscapeLine, while the address after mailto:
			// is written as is; an empty display name drops the CN parameter.
			if(!string.IsNullOrEmpty(organizer.DisplayName))
			{
				updateICS.AppendFormat("ORGANIZER;CN={0}:mailto:{1}\r\n",
					iCalendar.EscapeLine(organizer.DisplayName),
					organizer.Email);
			}
			else
			{
				updateICS.AppendFormat("ORGANIZER:mailto:{0}\r\n", organizer.Email);
			}
			Interlocked.Increment(ref iCalID);
			// For example, a file time of 132000000000000000 and a counter of 2 give a UID of
			// 1320000000000000002 followed by @ and the domain.
			updateICS.AppendFormat("UID:{0}{1}@{2}\r\n", DateTime.Now.ToFileTimeUtc(), iCalID, iCalConstants.WEBMAIL_DOMAIN);

			// Attendees come from the given collection, not from the database participant list.
			foreach (MailBee.Mime.EmailAddress adr in attendees)
			{
				if(!string.IsNullOrEmpty(adr.DisplayName))
				{
					updateICS.AppendFormat("ATTENDEE;ROLE=REQ-PARTICIPANT;CN={0}:mailto:{1}\r\n",
						iCalendar.EscapeLine(adr.DisplayName),
						adr.Email);
				}
				else
				{
					updateICS.AppendFormat("ATTENDEE;ROLE=REQ-PARTICIPANT:mailto:{0}\r\n",
						adr.Email);
				}
			}

			if (!string.IsNullOrEmpty(evt.EventText))
			{
				// The first JoinAndFold argument, 12, equals the length of the "DESCRIPTION:"
				// prefix on this line, just as 8 below equals the length of "SUMMARY:".
				updateICS.AppendFormat("DESCRIPTION:{0}\r\n", iCalendar.JoinAndFold(12, evt.EventText));
			}
			updateICS.AppendFormat("LAST-MODIFIED:{0}\r\n", evt.EventLastModified.ToString("yyyyMMddTHHmmssZ"));
			updateICS.AppendFormat("SEQUENCE:0\r\n");
			updateICS.AppendFormat("STATUS:CONFIRMED\r\n");
			if (!string.IsNullOrEmpty(evt.EventName))
			{
				updateICS.AppendFormat("SUMMARY:{0}\r\n", iCalendar.JoinAndFold(8, evt.EventName));
			}
			updateICS.AppendFormat("TRANSP:OPAQUE\r\n");
			updateICS.Append("END:VEVENT\r\n");
			updateICS.Append("END:VCALENDAR\r\n");
			return updateICS.ToString();
		}
		#endregion

		#region JSON
		/// <summary>
		/// Groups by event id and then by appointment id, both as invariant strings: appointments
		/// (event 5, id 1), (5, 2) and (6, 3) give {"5": {"1", "2"}, "6": {"3"}}. An empty list
		/// gives an empty dictionary.
		/// </summary>
		public static OrderedDictionary GetJsonSubCollection(List<Appointment> apmnts)
		{
			OrderedDictionary allApmnts = new OrderedDictionary();
			foreach (Appointment apmnt in apmnts)
			{
				string eventKey = apmnt._id_event.ToString(CultureInfo.InvariantCulture);
				// The OrderedDictionary indexer returns null for a missing key, so null here means
				// this event has not been seen yet.
				OrderedDictionary eventApmnts = allApmnts[eventKey] as OrderedDictionary;
				if (eventApmnts == null)
				{
					eventApmnts = new OrderedDictionary();
					allApmnts.Add(eventKey, eventApmnts);
				}

				string apmntKey = apmnt._id_appointment.ToString(CultureInfo.InvariantCulture);
				// When an appointment id repeats within an event, the first one's JSON is kept and
				// the later ones are skipped.
				OrderedDictionary json = eventApmnts[apmntKey] as OrderedDictionary;
				if (json == null)
				{
					json = apmnt.ToJson();
					eventApmnts.Add(apmntKey, json);
				}
			}
			return allApmnts;
		}

		/// <summary>
		/// Numbers are written as invariant-culture strings, and the status as its underlying byte
		/// value; email and hash are HTML-encoded.
		/// </summary>
		public OrderedDictionary ToJson()
		{
			OrderedDictionary participant = new OrderedDictionary();
			participant.Add("appointmentId", this._id_appointment.ToString(CultureInfo.InvariantCulture));
			participant.Add("eventId", this._id_event.ToString(CultureInfo.InvariantCulture));
			participant.Add("userId", this._id_user.ToString(CultureInfo.InvariantCulture));
			participant.Add("accessType", this._access_type.ToString(CultureInfo.InvariantCulture));
			participant.Add("status", ((byte)this._status).ToString(CultureInfo.InvariantCulture));

			participant.Add("email", WebMail.Utils.EncodeHtml(this._email));
			participant.Add("hash", WebMail.Utils.EncodeHtml(this._hash));
			return participant;
		}
		#endregion

		#region private methods

		/// <summary>
		/// Any state other than Update or Refuse falls to the default invitation wording, and every
		/// subject ends with " @ " and the start time from FormatDateForMail.
		/// </summary>
		private string GetSubjectText(MailBee.Mime.EmailAddress ownerEmail, AppointmentStateEnum state)
		{
			WebMail.WebmailResourceManager lManager = new WebMail.WebmailResourceManagerCreator().CreateResourceManager();

			StringBuilder sb = new StringBuilder();
			switch (state)
			{
				default:
					sb.AppendFormat("{0}{1}{2}{3}", lManager.GetString("AppointmentSubjectAddStart"),
						ParentEvent.EventName, lManager.GetString("AppointmentSubjectAddFrom"),
						!String.IsNullOrEmpty(ownerEmail.DisplayName) ? ownerEmail.DisplayName : ownerEmail.Email);
					break;

				case AppointmentStateEnum.Update:
					sb.AppendFormat("{0}{1}", lManager.GetString("AppointmentSubjectUpdateStart"), ParentEvent.EventName);
					break;

				case AppointmentStateEnum.Refuse:
					sb.AppendFormat("{0}{1}", lManager.GetString("AppointmentSubjectDeleteStart"), ParentEvent.EventName);
					break;
			}

			sb.AppendFormat(" @ {0}", FormatDateForMail(ParentEvent.EventTimeFrom));

			return sb.ToString();
		}
		/// <summary>
		/// Returns an empty string when there is no current HTTP request, which leaves the links in
		/// both bodies empty.
		/// </summary>
		private string GetUrl()
		{
			StringBuilder appLink = new StringBuilder();
			// The scheme is SERVER_PROTOCOL cut at its first slash, so "HTTP/1.1" gives "HTTP",
			// falling back to "http" when the variable is missing.
			if (HttpContext.Current != null && HttpContext.Current.Request != null && HttpContext.Current.Request.ServerVariables != null)
			{
				//protocol type
				appLink.Append((HttpContext.Current.Request.ServerVariables["SERVER_PROTOCOL"] != null) ? HttpContext.Current.Request.ServerVariables["SERVER_PROTOCOL"].Substring(0, HttpContext.Current.Request.ServerVariables["SERVER_PROTOCOL"].IndexOf('/')) : "http");
				appLink.Append("://");

				//server name
				appLink.Append(HttpContext.Current.Request.ServerVariables["HTTP_HOST"]);

				//root path
				string absPath = HttpContext.Current.Request.Url.AbsolutePath;
				if (absPath != null)
				{
					// Keeps the part of the current path before "/calendar/":
					// "/mail/calendar/view.aspx" gives "/mail".
					appLink.Append(absPath.Substring(0, absPath.IndexOf("/calendar/")));
				}

                appLink.Append("/calendar/event.aspx");
				// With id 12 and hash "ab12", this ends the link with
				// "/calendar/event.aspx?appointmentId=12&hash=ab12".
				appLink.AppendFormat("?appointmentId={0}&hash={1}", _id_appointment, _hash);
			}

			return appLink.ToString();
		}
		/// <summary>
		/// Fills a fixed HTML template whose colours, title and response block depend on state and
		/// on this appointment's status; the user parameter does not take part in the output.
		/// </summary>
		private string CreateAppointmentHtmlBody(Calendar cld, List<Appointment> participants, MailBee.Mime.EmailAddress accountEmail, AppointmentStateEnum state, string user)
		{
			WebMail.WebmailResourceManager lManager = new WebMail.WebmailResourceManagerCreator().CreateResourceManager();
			StringBuilder sbParticipants = new StringBuilder();
			foreach (Appointment participant in participants)
			{
				// Participant addresses are HTML-encoded before going into the list items.
				sbParticipants.AppendFormat(
					@"
					<li>
						&#x2022; {0}
					</li>",
					WebMail.Utils.EncodeHtml(participant.Email));
			}

            // Placeholders {0} to {16} match the arguments of the string.Format call below; styles
            // stay inline in attributes because a literal brace in this template would make
            // string.Format throw.
            const string format =
				@"
<div style=""width:500px;background:#ffffff;"">
	<div style=""height:2px;background:{0};border-left:1px solid #fff;border-right:1px solid #fff;padding:0px;line-height:1px;overflow:hidden;font-size:1px;""></div>
	<div style=""border-left:2px solid {0}; border-right:2px solid {0}; background:#fff;"">
		<div style=""height:28px; padding:6px 10px 0px 0px;line-height:1.4; font:bold 13px Tahoma,Arial,Sans-serif;background:{1};"">
			&nbsp;&nbsp;{2}
		</div>
		<table cellpadding=""0"" cellspacing=""8"" border=""0"" width=""100%"" style=""border-collapse:separate !important;border-spacing:8px !important;font:normal 13px Tahoma,Arial,Sans-serif; color:#222;"">
			<tr>
				<td></td>
				<td valign=""top"">
					<h3 style=""padding-top:8px;padding-bottom:6px;margin:0;font:bold 16px Tahoma,Arial,Sans-serif;"">{3}</h3>
				</td>
				<td valign=""top"" align=""right"">
					<a href=""{4}"" style=""font-weight:bold;color:#20c;white-space:nowrap"">{5} &raquo;</a>
				</td>
			</tr>
			<tr>
				<td style=""white-space:nowrap;font:normal 13px Tahoma,Arial,Sans-serif; color:#696969; padding-left:5px;"" valign=""top"">{6}</td>
				<td colspan=""2"" style=""font:normal 13px Tahoma,Arial,Sans-serif; color:#222;"" valign=""top"">{7}</td>
			</tr>
			<tr>
				<td width=""10%"" style=""white-space:nowrap;font:normal 13px Tahoma,Arial,Sans-serif; color:#696969; padding-left:5px;"" valign=""top"">{8}</td>
				<td width=""75%"" colspan=""2"" style=""font:normal 13px Tahoma,Arial,Sans-serif; color:#222;"" valign=""top"">{9}</td>
			</tr>
			<tr>
				<td style=""white-space:nowrap;font:normal 13px Tahoma,Arial,Sans-serif; color:#696969; padding-left:5px;"" valign=""top"">{10}</td>
				<td colspan=""2"" style=""font:normal 13px Tahoma,Arial,Sans-serif; color:#222;"" valign=""top"">{11}</td>
			</tr>
			<tr>
				<td style=""white-space:nowrap;font:normal 13px Tahoma,Arial,Sans-serif; color:#696969; padding-left:5px;"" valign=""top"">{12}</td>
				<td colspan=""2"" style=""font:normal 13px Tahoma,Arial,Sans-serif; color:#222;padding-bottom:8px;"" valign=""top"">
					<ul style=""list-style-type:none;margin:0px; padding:0px;"">
						<li>
							&#x2022; {13} <span style=""white-space:nowrap;font:normal 13px Tahoma,Arial,Sans-serif; color:#696969;"">&ndash; {14}</span>
						</li>
						{15}
					</ul>
				</td>
			</tr>
		</table>
	</div>
	{16}
	<div style=""height:2px;background:{0};border-left:1px solid #fff;border-right:1px solid #fff;line-height:1px;padding:0px;overflow:hidden;font-size:1px;""></div>
</div>";

			string bgColor1, bgColor2, bgColor3, textColor;
			// Update uses orange tones, Refuse red with white text, and every other state grey and
			// blue.
			switch (state)
			{
				case AppointmentStateEnum.Update:
					bgColor1 = "#EFCE95";
					bgColor2 = "#FFF1AF";
					bgColor3 = "#FFF9DF";
					textColor = "#CF8126";
					break;
				case AppointmentStateEnum.Refuse:
					bgColor1 = "#EF7777";
					bgColor2 = "#FFAFAF";
					bgColor3 = "#FFF";
					textColor = "#FFF";
					break;
				default:
					bgColor1 = "#CCCCCC";
					bgColor2 = "#E9EFF8";
					bgColor3 = "#EFF6FF";
					textColor = "#485260";
					break;
			}

			string status = string.Empty;
			string statusYes = string.Empty;
			string statusMaybe = string.Empty;
			string statusNo = string.Empty;

			string eventURL = WebMail.Utils.EncodeHtml(GetUrl());
			// The current answer is shown as plain text, and each other choice becomes a link
			// adding &status=1 for yes, 2 for no or 3 for maybe to the already HTML-encoded event
			// URL.
			switch (_status)
			{
				case AppointmentStatusEnum.Yes:
					status = lManager.GetString("AppointmentRespondYes");
					statusMaybe = string.Format(@"<a href=""{0}&status=3"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondMaybe"));
					statusNo = string.Format(@"<a href=""{0}&status=2"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondNo"));

					break;
				case AppointmentStatusEnum.No:
					status = lManager.GetString("AppointmentRespondNo");
					statusYes = string.Format(@"<a href=""{0}&status=1"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondYes"));
					statusMaybe = string.Format(@"<a href=""{0}&status=3"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondMaybe"));

					break;
				case AppointmentStatusEnum.Maybe:
					status = lManager.GetString("AppointmentRespondMaybe");
					statusYes = string.Format(@"<a href=""{0}&status=1"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondYes"));
					statusNo = string.Format(@"<a href=""{0}&status=2"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondNo"));
					break;
				// Without a recorded answer, all three choices are links, in the smaller font.
				default:
					status = string.Empty;
					statusYes = string.Format(@"<a href=""{0}&status=1"" style=""font:normal 11px Tahoma,Arial,Sans-serif; margin-right:10px;"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondYes"));
					statusMaybe = string.Format(@"<a href=""{0}&status=3"" style=""font:normal 11px Tahoma,Arial,Sans-serif; margin-right:10px;"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondMaybe"));
					statusNo = string.Format(@"<a href=""{0}&status=2"" style=""font:normal 11px Tahoma,Arial,Sans-serif; margin-right:10px;"">{1}</a>", eventURL, lManager.GetString("AppointmentRespondNo"));
					break;
			}

			string answerStatus = string.Empty;
			// A cancellation gets no response block, so {16} stays empty.
			if (state != AppointmentStateEnum.Refuse)
			{
				answerStatus = string.Format(
@"
				<div id=""currentRespond"" style=""text-align:center;border-left:2px solid {0}; border-right:2px solid {0}; background:{1};padding-bottom:8px"">
					<div style=""color:{2}; border-top:1px solid {0};padding-top:6px; font:bold 15px Tahoma,Arial,Helvetica,sans-serif"">{3}</div>
					{4}
					{5}
					{6}
				</div>",
					bgColor1, bgColor3, textColor, status, statusYes, statusMaybe, statusNo);
			}

			// The organizer (placeholder {13}) is the display name when there is one and the
			// address otherwise.
			string ret = string.Format(format, 
				bgColor1,
				bgColor2,
				state == AppointmentStateEnum.Refuse ? lManager.GetString("AppointmentMsgTitleCancel") : state == AppointmentStateEnum.Update ? lManager.GetString("AppointmentMsgTitleUpdate") : lManager.GetString("AppointmentMsgTitleInvite"),
				WebMail.Utils.EncodeHtml(ParentEvent.EventName),
				eventURL,
				lManager.GetString("AppointmentMoreInfo"),
				lManager.GetString("Calendar"),
				WebMail.Utils.EncodeHtml(cld.CalendarName),
				lManager.GetString("AppointmentEventWhen"),
				FormatDateForMail(ParentEvent.EventTimeFrom),
				lManager.GetString("AppointmentEventDescription"),
				WebMail.Utils.EncodeHtml(ParentEvent.EventText),
				lManager.GetString("AppointmentEventParticipants"), 
				WebMail.Utils.EncodeHtml(!String.IsNullOrEmpty(accountEmail.DisplayName) ? accountEmail.DisplayName : accountEmail.Email), 
				lManager.GetString("AppointmentOrganizer"),
				sbParticipants, 
				answerStatus);

			return ret;
		}

		/// <summary>
		/// Plain-text counterpart of the HTML body, with seven sections filling the placeholders of
		/// format in order; names and text are not encoded here.
		/// </summary>
		private string CreateAppointmentPlainBody(Calendar cld, List<Appointment> participants, MailBee.Mime.EmailAddress accountEmail, AppointmentStateEnum state, string user)
		{
			WebMail.WebmailResourceManager lManager = new WebMail.WebmailResourceManagerCreator().CreateResourceManager();

			StringBuilder sbParticipants = new StringBuilder();
			foreach (Appointment participant in participants)
			{
				// Each participant gets one line, tab-indented.
				sbParticipants.AppendFormat("\t{0}\r\n", participant._email);
			}

			const string format = "{0}\r\n\r\n{1}\r\n{2}\r\n{3}\r\n{4}\r\n{5}\r\n{6}\r\n";

			return string.Format(format,
				state == AppointmentStateEnum.Refuse ? lManager.GetString("AppointmentMsgTitleCancel") : state == AppointmentStateEnum.Update ? lManager.GetString("AppointmentMsgTitleUpdate") : lManager.GetString("AppointmentMsgTitleInvite"),
				string.Format("{0} {1}", lManager.GetString("AppointmentEventName"), ParentEvent.EventName),
				string.Format("{0} {1}", lManager.GetString("AppointmentEventWhen"), FormatDateForMail(ParentEvent.EventTimeFrom)),
				string.Format("{0}: {1}", lManager.GetString("Calendar"), cld.CalendarName),
				string.Format("{0}:\r\n\t{1} {2}\r\n{3}", lManager.GetString("AppointmentEventParticipants"), !String.IsNullOrEmpty(accountEmail.DisplayName) ? accountEmail.DisplayName : accountEmail.Email, lManager.GetString("AppointmentOrganizer"), sbParticipants.ToString()),
				string.Format("{0}:\r\n{1}", lManager.GetString("AppointmentEventDescription"), ParentEvent.EventText),
				string.Format("{0}: ({1})", lManager.GetString("AppointmentMoreInfo"), GetUrl())
			);
		}

		/// <summary>
		/// Produces day name, two-digit day, short month name, four-digit year and 24-hour time,
		/// all names taken from resources on each call.
		/// </summary>
		public static string FormatDateForMail(DateTime date)
		{
			WebMail.WebmailResourceManager lManager = new WebMail.WebmailResourceManagerCreator().CreateResourceManager();
			string[] days = new string[] {
				lManager.GetString("DayToolSunday"),
				lManager.GetString("DayToolMonday"),
				lManager.GetString("DayToolTuesday"),
				lManager.GetString("DayToolWednesday"),
				lManager.GetString("DayToolThursday"),
				lManager.GetString("DayToolFriday"),
				lManager.GetString("DayToolSaturday")
			};
			string[] months = new string[] {
				lManager.GetString("ShortMonthJanuary"),
				lManager.GetString("ShortMonthFebruary"),
				lManager.GetString("ShortMonthMarch"),
				lManager.GetString("ShortMonthApril"),
				lManager.GetString("ShortMonthMay"),
				lManager.GetString("ShortMonthJune"),
				lManager.GetString("ShortMonthJuly"),
				lManager.GetString("ShortMonthAugust"),
				lManager.GetString("ShortMonthSeptember"),
				lManager.GetString("ShortMonthOctober"),
				lManager.GetString("ShortMonthNovember"),
				lManager.GetString("ShortMonthDecember")
			};

			// DayOfWeek counts from Sunday as 0, matching the order of days, and Month runs 1 to
			// 12, hence the minus one into months.
			return string.Format("{0}, {1} {2} {3}, {4}:{5}",
				days[(int)date.DayOfWeek],
				date.ToString("dd"),
				months[date.Month - 1],
				date.ToString("yyyy"),
				date.ToString("HH"),
				date.ToString("mm"));
		}

		#endregion
	}
}
