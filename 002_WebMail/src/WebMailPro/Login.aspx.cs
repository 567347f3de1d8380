using System;
using System.Web.UI.WebControls;

namespace WebMailPro
{
	/// <summary>
	/// The archive viewer's login (Login.aspx at the site's root): the user and password of archive.xml,
	/// which are also the mail-server control account the archive settings switch archiving through.
	/// </summary>
	public class Login : System.Web.UI.Page
	{
		protected Label lblError;
		protected TextBox login;
		protected TextBox password;

		protected void btnLogin_OnClick(object sender, EventArgs e)
		{
			AdminPanelArchiveSettings settings = new AdminPanelArchiveSettings();
			settings.LoadArchiveSettings();
			if (login.Text != settings.User || password.Text != settings.Pass)
			{
				lblError.Text = "Wrong login or password.";
				return;
			}
			Session["AUTH"] = settings.User;
			Session["Password"] = settings.Pass;
			Response.Redirect("WebMailPro/webmail.aspx");
		}
	}
}
