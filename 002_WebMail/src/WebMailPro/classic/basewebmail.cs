using System;
using WebMail;

namespace WebMailPro.classic
{
	/// <summary>
	/// The archive viewer's pages: WebMailPro/webmail.aspx, the search form and the messages found
	/// (classic/inbox.ascx), and WebMailPro/settings.aspx, the archive settings (classic/SettingsCommon.ascx);
	/// the script their controls gather, and the errors and reports they leave.
	/// </summary>
	public class basewebmail : System.Web.UI.Page
	{
		protected Inbox _Control_Inbox;
		protected SettingsCommon _Control_SettingsCommon;
		protected jsbuilder js = new jsbuilder();
		protected string errorText = string.Empty;
		protected string reportText;

		protected void Page_Load(object sender, EventArgs e)
		{
			if (_Control_Inbox != null) _Control_Inbox.js = js;
			if (_Control_SettingsCommon != null) _Control_SettingsCommon.js = js;
		}

		protected void Page_PreRender(object sender, EventArgs e)
		{
			reportText = (string)Session["report_text"];
			Session.Remove("report_text");
		}

		public void OutputException(Exception e)
		{
			Log.WriteException(e);
			errorText = e.Message;
		}
	}
}
