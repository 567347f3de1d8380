using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace WebMail.PDA
{
	/// <summary>
	/// The account's folders (screen=allfolders), each a link to its list with its unread and all messages.
	/// </summary>
	public class Folders : System.Web.UI.UserControl
	{
		protected HtmlGenericControl divFolders;

		protected void Page_Load(object sender, EventArgs e)
		{
			Account acct = (Account)Session["account"];
			if (acct == null) Response.Redirect("default.aspx?error=1");

			foreach (Folder folder in new BaseWebMailActions(acct, Page).GetFolders())
			{
				HyperLink hlkFolder = new HyperLink();
				hlkFolder.Text = Server.HtmlEncode(Utils.GetLocalizedFolderNameByType(folder));
				hlkFolder.NavigateUrl = "../pdawebmail.aspx?screen=list&f_id=" + folder.ID;
				HtmlGenericControl row = new HtmlGenericControl("div");
				row.Controls.Add(hlkFolder);
				row.Controls.Add(new LiteralControl(" (" + folder.UnreadMessageCount + "/" + folder.MessageCount + ")"));
				divFolders.Controls.Add(row);
			}
		}
	}
}
