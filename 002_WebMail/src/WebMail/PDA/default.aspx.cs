using System;
using System.Web;
using System.Web.UI.WebControls;

namespace WebMail.PDA
{
	/// <summary>
	/// The PDA login: an account's e-mail address and the password its incoming mail server takes.
	/// "Remember me" sets the auto-login cookies that pdawebmail.aspx reads.
	/// </summary>
	public class _default : System.Web.UI.Page
	{
		protected Label lblError;
		protected TextBox email;
		protected TextBox password;
		protected CheckBox remember;

		protected void Page_Load(object sender, EventArgs e)
		{
			if (!IsPostBack && Request["error"] == "1")
				lblError.Text = new WebmailResourceManagerCreator().CreateResourceManager().GetString("PleaseLogIn");
		}

		protected void login_OnClick(object sender, EventArgs e)
		{
			Account found = DbManager.Use(dbm => dbm.SelectAccountByEmail(email.Text.Trim()));

			Account acct = (found == null) ? null : Account.LoadFromDb(found.ID, found.IDUser);
			if (acct != null)
			{
				acct.MailIncomingPassword = password.Text;
				MailProcessor mp = new MailProcessor(DbStorageCreator.CreateDatabaseStorage(acct));
				try
				{
					mp.Connect();
				}
				catch (WebMailException ex)
				{
					Log.WriteException(ex);
					acct = null;
				}
				finally
				{
					mp.Disconnect();
				}
			}
			if (acct == null)
			{
				lblError.Text = new WebmailResourceManagerCreator().CreateResourceManager().GetString("WrongLoginOrPassword");
				return;
			}

			Session["account"] = acct;
			Session["AUserId"] = acct.IDUser;
			if (remember.Checked)
			{
				Response.Cookies.Add(new HttpCookie("awm_autologin_id", acct.ID.ToString()) { Expires = DateTime.Now.AddDays(14) });
				Response.Cookies.Add(new HttpCookie("awm_autologin_data", Utils.GetMD5DigestHexString(Utils.EncodePassword(acct.MailIncomingPassword))) { Expires = DateTime.Now.AddDays(14) });
			}
			Response.Redirect("pdawebmail.aspx?screen=check_mail&type=1");
		}
	}
}
