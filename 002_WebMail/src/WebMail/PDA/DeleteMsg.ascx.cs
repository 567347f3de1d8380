using System;
using System.Text.RegularExpressions;
using System.Web.UI.WebControls;

namespace WebMail.PDA
{
	/// <summary>
	/// Asks before deleting the message of screen=delete&amp;id=.. (the id of the message screens), deletes it
	/// as the account says (BaseWebMailActions.DeleteMessage) and goes back to the last list.
	/// </summary>
	public class DeleteMsg : System.Web.UI.UserControl
	{
		protected Label lblError;
		protected Button btnDelete;
		protected HyperLink hlkCancel;

		private Account acct;
		private WebmailResourceManager _resMan;

		protected void Page_Load(object sender, EventArgs e)
		{
			acct = (Account)Session["account"];
			if (acct == null) Response.Redirect("default.aspx?error=1");
			if (Request["id"] == null) Response.Redirect("pdawebmail.aspx?screen=list");

			_resMan = new WebmailResourceManagerCreator().CreateResourceManager();
			btnDelete.Text = _resMan.GetString("Delete");
			hlkCancel.Text = _resMan.GetString("Cancel");
			hlkCancel.NavigateUrl = "../pdawebmail.aspx?screen=content&id=" + Server.UrlEncode(Request["id"]);
		}

		protected void btnDelete_OnClick(object sender, EventArgs e)
		{
			try
			{
				new BaseWebMailActions(acct, Page).DeleteMessage(Convert.ToInt32(Regex.Split(Request["id"], "---")[0]));
			}
			catch (WebMailException ex)
			{
				Log.WriteException(ex);
				lblError.Text = _resMan.GetString("WebMailException");
				return;
			}
			Response.Redirect("pdawebmail.aspx?screen=list&f_id=" + ((Session["msg_list_f_id"] == null) ? "-1" : Session["msg_list_f_id"].ToString()) +
				((Session["msg_list_page"] == null) ? "" : ("&page=" + Session["msg_list_page"].ToString())) +
				(((Session["is_search_msg_list"] == null) || (!(bool)Session["is_search_msg_list"])) ? "" : ("&LookFor=" + Server.UrlEncode((string)Session["look_for_msg_list"]))));
		}
	}
}
