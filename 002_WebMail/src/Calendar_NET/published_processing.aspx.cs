/*
 * Answers a shared calendar's page requests with JSON, choosing the query by the "action" request
 * value and always scoping it to the calendar id held in session. All data comes from DBHelper.
 * Any exception is logged and turned into an error JSON, while an unknown action writes an empty
 * array.
 */
namespace Calendar_NET
{
	using System;
	using System.Web.UI;
	using System.Collections;
	using System.Collections.Specialized;

	using LitJson;

	using WebMail;

	public class published_processing : System.Web.UI.Page
	{
		protected WebmailResourceManager _resMan;
		protected WebmailSettings sett = new WebmailSettings().CreateInstance();

		protected void Page_Load(object sender, EventArgs e)
		{
			JsonData json = null;
			DBHelper _dbHelper = new DBHelper();
			// Without a calendar id in session no query runs, and an error JSON is written
			// instead.
			if (Session["calendar_id"] != null)
			{
				_resMan = new WebmailResourceManagerCreator().CreateResourceManager();

				string calID = Session["calendar_id"].ToString();

				try
				{
					switch (Request["action"])
					{
						case "get_events":
							json = _dbHelper.SelectEvents(Request["from"],Request["till"],"0",true,calID);
							break;
						case "get_data":
						{
							IDictionary data = new OrderedDictionary();
							// Element 0 is used as the range start and element 1 as the end,
							// worked out from the week-start setting and the time zone.
							string[] monthLimits = DBHelper.getMonthLimits(sett.WeekStartsOn, _dbHelper.GetTimeZone());
				
							// The ordered dictionary keeps "calendar" ahead of "events" in the
							// serialized object.
							data.Add("calendar", _dbHelper.SelectPublicCalendarHash(calID));
							data.Add("events", _dbHelper.SelectEventsHash(monthLimits[0], monthLimits[1], "0", true, calID));
							json = JsonMapper.ToJson(data);
						} break;
						case "get_calendar":
							json = _dbHelper.SelectPublicCalendar(calID);
							break;
						default:
							// Leaving json null makes the output step below write "[]".
							json = null;
							break;
					}
				}
				catch (Exception ex)
				{
					Log.WriteException(ex);
					// The message is sent to the client, so callers get the error text rather than
					// an empty result.
					json = _dbHelper.GetErrorJsonString("", ex.Message);
				}
			}
			else
			{
				json = _dbHelper.GetErrorJsonString("", "Can't load publicated calendar. Check calendar link.");
			}
		
			// Output JSON
			if (json != null)
				Response.Write(json.ToString());
			else
				Response.Write("[]");
		}
	}
}
