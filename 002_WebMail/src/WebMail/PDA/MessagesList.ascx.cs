using System;
using System.Globalization;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace WebMail.PDA
{
	/// <summary>
	/// One page of a folder's messages (screen=list&amp;f_id=..&amp;page=..&amp;LookFor=..; f_id -1 or none: the Inbox),
	/// newest first, unread ones in bold. Keeps the list's folder, page and search in the session for the
	/// other screens' links back.
	/// </summary>
	public class MessagesList : System.Web.UI.UserControl
	{
		protected Label lblReport;
		protected Label lblFolder;
		protected HtmlInputText tbLookFor;
		protected HtmlGenericControl divMessages;
		protected HyperLink hlkPrevPage;
		protected Label lblPage;
		protected HyperLink hlkNextPage;

		protected void Page_Load(object sender, EventArgs e)
		{
			Account acct = (Account)Session["account"];
			if (acct == null) Response.Redirect("default.aspx?error=1");

			string lookFor = (Request["LookFor"] ?? string.Empty).Trim();
			if (IsPostBack && tbLookFor.Value.Trim() != lookFor)
				Response.Redirect("pdawebmail.aspx?screen=list&LookFor=" + Server.UrlEncode(tbLookFor.Value.Trim()));
			tbLookFor.Value = lookFor;

			WebmailResourceManager resMan = new WebmailResourceManagerCreator().CreateResourceManager();
			if (Session["report_text"] != null)
			{
				lblReport.Text = Server.HtmlEncode(Session["report_text"].ToString());
				Session.Remove("report_text");
			}

			BaseWebMailActions actions = new BaseWebMailActions(acct, Page);
			long folderId;
			long.TryParse(Request["f_id"], out folderId);
			Folder folder = (folderId > 0) ? actions.GetFolder(folderId) : null;
			if (folder == null) folder = actions.GetFolder(FolderType.Inbox);
			int page;
			int.TryParse(Request["page"], out page);
			page = Math.Max(page, 1);

			Session["msg_list_f_id"] = folder.ID;
			Session["msg_list_page"] = page;
			Session["is_search_msg_list"] = lookFor.Length > 0;
			Session["look_for_msg_list"] = lookFor;

			int count, unread;
			WebMailMessageCollection messages = actions.GetMessages(folder.ID, folder.Name, page, 0, 0, lookFor, 1, out count, out unread);
			lblFolder.Text = Server.HtmlEncode(Utils.GetLocalizedFolderNameByType(folder)) + ((unread > 0) ? (" (" + unread + ")") : "");
			foreach (WebMailMessage msg in messages)
			{
				string id = msg.IDMsg + "---" + ((msg.StrUid.Length > 0) ? msg.StrUid : msg.IntUid.ToString(CultureInfo.InvariantCulture)) + "---" + msg.IDFolderDB
					+ "---" + msg.FolderFullName.Replace("#", "") + "---" + msg.OverrideCharset;
				HyperLink hlkMsg = new HyperLink();
				hlkMsg.Text = Server.HtmlEncode(msg.Subject.Length > 0 ? msg.Subject : "(no subject)");
				hlkMsg.NavigateUrl = "../pdawebmail.aspx?screen=" + ((folder.Type == FolderType.Drafts) ? "new&action=send_from_drafts" : "content") + "&id=" + Server.UrlEncode(id) + "&page=" + page;
				hlkMsg.Font.Bold = !msg.Seen;
				HtmlGenericControl row = new HtmlGenericControl("div");
				row.Controls.Add(hlkMsg);
				row.Controls.Add(new LiteralControl(" " + Server.HtmlEncode(msg.FromMsg.ToString()) + ", " + new DateFormatting(acct, msg.MsgDate).FullDate));
				divMessages.Controls.Add(row);
			}

			int pages = Math.Max(1, (count + acct.UserOfAccount.Settings.MsgsPerPage - 1) / acct.UserOfAccount.Settings.MsgsPerPage);
			string listUrl = "../pdawebmail.aspx?screen=list&f_id=" + folder.ID + ((lookFor.Length > 0) ? ("&LookFor=" + Server.UrlEncode(lookFor)) : "") + "&page=";
			lblPage.Text = page + "/" + pages;
			hlkPrevPage.Text = resMan.GetString("Prev");
			hlkPrevPage.NavigateUrl = listUrl + (page - 1);
			hlkPrevPage.Visible = page > 1;
			hlkNextPage.Text = resMan.GetString("Next");
			hlkNextPage.NavigateUrl = listUrl + (page + 1);
			hlkNextPage.Visible = page < pages;
		}
	}
}
