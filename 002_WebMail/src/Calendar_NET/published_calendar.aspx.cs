/*
 * Resolves a calendar hash from the request's "calendar" parameter into session state. Page_Load
 * builds the resource manager, replaces the field's default skin and language with the configured
 * ones, and registers an empty ResizeElements script function through the jsbuilder. A DBHelper
 * lookup by hash then sets Session calendar_id and access_level from the first returned row. Both
 * values are cleared to null when the hash is empty or no row comes back.
 */
using System;
using System.Data;

using WebMail;

namespace Calendar_NET
{
	public class published_calendar : System.Web.UI.Page
	{
		protected WebmailResourceManager _resMan;

		protected string action;
		protected string request;
		protected Account acct;
		protected string id_calendar;
		protected WebMail.classic.jsbuilder js = new WebMail.classic.jsbuilder();
		protected WebmailSettings sett = new WebmailSettings().CreateInstance();

		protected string defaultSkin = "AllaVo";
		protected string defaultLang = "English";
		protected string strBodyOnClick = string.Empty;


		protected System.Web.UI.HtmlControls.HtmlForm form;

		protected void Page_Load(object sender, System.EventArgs e)
		{
			// A missing parameter becomes an empty string, so it takes the branch that clears both
			// session values.
			string hash = Request["calendar"] ?? "";

			WebmailResourceManagerCreator resManCreator = new WebmailResourceManagerCreator();
			_resMan = resManCreator.CreateResourceManager();

			defaultSkin = sett.DefaultSkin;
			defaultLang = sett.DefaultLanguage;

			js.AddText("function ResizeElements(mode) {}");


			if(hash != "") {

				DBHelper db = new DBHelper();
				DataTable dt = db.GetCalendarParametersByHash(hash);
			
				if(dt != null && dt.Rows.Count > 0 && dt.Rows[0]["id_user"] != null) 
				{
					this.id_calendar = dt.Rows[0]["id_calendar"].ToString();
					Session["calendar_id"] = this.id_calendar;
					Session["access_level"] = dt.Rows[0]["int_access_level"].ToString();
				}
				else
				{
					Session["calendar_id"] = null;
					Session["access_level"] = null;
				}
			
			
			}
			else
			{
				Session["calendar_id"] = null;
				Session["access_level"] = null;
			}
		}
	}
}
