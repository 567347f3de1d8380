using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace WebMail.PDA
{
	/// <summary>
	/// The user's address book (screen=contacts): its groups and contacts, each a link to a new message
	/// to it (screen=new&amp;group_id=.. or &amp;contact_id=..).
	/// </summary>
	public class Contacts : System.Web.UI.UserControl
	{
		protected HtmlGenericControl divContacts;

		protected void Page_Load(object sender, EventArgs e)
		{
			Account acct = (Account)Session["account"];
			if (acct == null) Response.Redirect("default.aspx?error=1");

			foreach (AddressBookGroupContact item in new BaseWebMailActions(acct, Page).GetContactsGroups())
			{
				HyperLink hlkItem = new HyperLink();
				hlkItem.Text = Server.HtmlEncode((item.fullname.Length > 0) ? item.fullname : item.email);
				hlkItem.NavigateUrl = "../pdawebmail.aspx?screen=new&" + (item.isGroup ? "group_id=" : "contact_id=") + item.id;
				HtmlGenericControl row = new HtmlGenericControl("div");
				row.Controls.Add(hlkItem);
				row.Controls.Add(new LiteralControl(" " + Server.HtmlEncode(item.email)));
				divContacts.Controls.Add(row);
			}
		}
	}
}
