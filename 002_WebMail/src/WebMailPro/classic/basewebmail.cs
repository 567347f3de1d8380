using System;
using WebMail;

namespace WebMailPro.classic
{
	/// <summary>
	/// The archive viewer's page (WebMailPro/webmail.aspx): the search form and the messages found
	/// (classic/inbox.ascx), the script its controls gather, and the errors and reports they leave.
	/// </summary>
	public class basewebmail : System.Web.UI.Page
	{
		protected Inbox _Control_Inbox;
		protected jsbuilder js = new jsbuilder();
		protected string errorText = string.Empty;
		protected string reportText;

		protected void Page_Load(object sender, EventArgs e)
		{
			_Control_Inbox.js = js;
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
