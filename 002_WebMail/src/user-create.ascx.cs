/*
 * Form control for creating a user in the domain saved in the session under "selectedDomain". On
 * submit it creates the mail server user when the "Server" plugin exists, then the WebMail user
 * and account when the "WebMail" plugin exists. The mail server user is removed again if the
 * WebMail step throws or the license user limit is reached. On failure the control itself is saved
 * under "xmail_create_control", so the next non-postback load can refill the login field. On
 * success that entry is cleared, a session message is set and the page redirects to the Users
 * plugin.
 */
using System;

using WebMail;
using System.Web;
using System.Web.UI;
using System.Data.SqlClient;

public class user_create : UserControl
{
	protected int _id_acct = -1;
	protected string _selectedDomain = String.Empty;
	protected string _selectedDomainName = String.Empty;
	public int AccountID
	{
		get{ return _id_acct; }
		set{ _id_acct = value; }
	}
	protected bool _mailing_list = false;
	public bool MailingList
	{
		get{ return _mailing_list; }
		set{ _mailing_list = value; }
	}
	protected bool _isServerExist = false;
	protected bool _isWebMailExist = false;

	protected System.Web.UI.HtmlControls.HtmlInputText txtXmailLogin;
	protected System.Web.UI.HtmlControls.HtmlTableRow tr_password;
	protected System.Web.UI.WebControls.TextBox txtXmailPassword;
	protected System.Web.UI.WebControls.Button SubmitButton;

	protected void Page_Load(object sender, System.EventArgs e)
	{
		_isServerExist = Plugin.IsPluginExist("Server", ((DefaultPage)Page).Settings);
		_isWebMailExist = Plugin.IsPluginExist("WebMail", ((DefaultPage)Page).Settings);
		
		_selectedDomain = AdminPanelUtils.LoadState("selectedDomain", Page.Session).ToString();
		SelectedValueStruct svs = AdminPanelUtils.ParseSelectedValue(_selectedDomain);
		// The decoded name is kept in _selectedDomainName, while the submit path parses the raw
		// _selectedDomain again.
		_selectedDomainName = HttpUtility.UrlDecode(svs.Name);
		
		if (!Page.IsPostBack)
		{
			user_create uc = AdminPanelUtils.LoadState("xmail_create_control", Page.Session) as user_create;
			if (uc != null)
			{
				txtXmailLogin.Value = uc.txtXmailLogin.Value;
			}
			// A mailing list has no password input; submit then uses a fixed placeholder password
			// instead.
			if (MailingList)
			{
				// don't display 'Password' row
				tr_password.Visible = false;
			}
		}
	}

	/// <summary>
	/// The mailbox size is the WebMail limit divided by 1024 and rounded, for example 2097152 gives
	/// 2048; without WebMail a fixed 100000 is used.
	/// </summary>
	protected void AddXmailUser(string domain, string login, string password, bool MailingList)
	{
		double mboxSize = 0;
		if (_isWebMailExist)
		{
			WebMailSettingsCreator settingsCreator = new WebMailSettingsCreator();
			WebmailSettings webMailSettings = settingsCreator.CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
			mboxSize = Math.Round(webMailSettings.MailboxSizeLimit / 1024.0);
		}
		else
		{
			mboxSize = Math.Round(100000.0);
		}
		XMUser.AddUser(domain, login, password, MailingList, mboxSize, false);
	}

	/// <summary>
	/// Returns true when the license user limit is reached, in which case no user or account is
	/// created. If loading the domain throws, Domain keeps the new instance created above, so the
	/// checks below still run against it.
	/// </summary>
	protected bool AddWebmailUser(string domain, string login, string password, bool MailingList)
	{
		Boolean isExceededMaxUsersNum = false;
		
		//get webmail settings
		WebMailSettingsCreator settingsCreator = new WebMailSettingsCreator();
		WebmailSettings settings = settingsCreator.CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
		
		//get domain settings
		Domain Domain = new Domain();
		try
		{
			Domain = Domain.LoadFromDb(domain);
		}
		catch (WebMailException exc)
		{
			Log.WriteException(exc);
			AdminPanelUtils.SetPageErrorMessage(Page, exc.Message);
		}
		
		if (Domain != null)
		{
			int licensesNumber = Utils.GetLicensesNum(settings.LicenseKey);
			int usersNumber = User.GetUsersCountNotDel();
			
			// The caller must be the super admin or a subadmin of this domain. Session["AdminID"]
			// is read and parsed only when the super admin check fails.
			if (!(AdminPanelUtils.IsSuperAdmin(Page.Session, ((DefaultPage)Page).Settings) ||
				Subadmin.IsSubadminDomain(Int32.Parse(Session["AdminID"].ToString()), Domain.ID)))
			{
				throw new WebMailException("You have no rights to create users in this domain.");
			}

			// A license count of 0 or less means no limit; with 10 licenses and 10 non-deleted
			// users the limit counts as reached.
			if (licensesNumber > 0 && usersNumber >= licensesNumber) 
				isExceededMaxUsersNum = true;
			
			if (!isExceededMaxUsersNum)
			{
				User newuser = User.CreateUser(isExceededMaxUsersNum);
				
				int incomingPort = settings.IncomingMailPort;
				int outgoingPort = settings.OutgoingMailPort;
				short intervalValue = 10;
				long mboxSize = settings.MailboxSizeLimit;
				try
				{
                    // The address is login plus "@" plus the domain name, and the incoming and
                    // outgoing hosts come from the domain record.
                    Account acct = newuser.CreateAccount(true, false, login + "@" + Domain.Name, IncomingMailProtocol.WMServer, Domain.MailIncomingHost,
                            login, password, incomingPort, Domain.MailOutgoingHost, "", "", outgoingPort, false, "", false, DefaultOrder.DateDesc, 
                            false, MailMode.LeaveMessagesOnServer, intervalValue, String.Empty, SignatureType.Plain, SignatureOptions.DontAddSignature, 
                            "/", 0, FolderSyncType.DontSync, false, Domain.ID, MailingList, -1, "");
					_id_acct = acct.ID;
                    // The mailbox limit from the WebMail settings is applied after creation and
                    // saved with an update.
                    if (acct.UserOfAccount != null && acct.UserOfAccount.Settings != null)
                    {
                        acct.UserOfAccount.Settings.MailboxLimit = mboxSize;
                        acct.Update(true);
                    }
				}
				catch (WebMailException exc)
				{
					Log.WriteException(exc);
					// The user just created is deleted before rethrowing, so no user is left
					// without an account.
					newuser.Delete();
					throw;
				}
			}
		}
		return isExceededMaxUsersNum;
	}
	protected void SubmitButton_Click(object sender, System.EventArgs e)
	{
		bool success = false;
        bool isLimited = false;
		try
		{
			SelectedValueStruct selValDomain = AdminPanelUtils.ParseSelectedValue(_selectedDomain);
			string password = "*******";
			if(!MailingList)
			{
				password = txtXmailPassword.Text;
			}
			if (_isServerExist)
			{
				AddXmailUser(selValDomain.Name, txtXmailLogin.Value, password, MailingList);
			}
			if (_isWebMailExist)
			{
				try
				{
					isLimited = AddWebmailUser(selValDomain.Name, txtXmailLogin.Value, password, MailingList);
				}
				catch
				{
					// the mail server user added above is removed again
					if (_isServerExist)
					{
						XMUser.DeleteUser(selValDomain.Name, txtXmailLogin.Value);
					}
					throw;
				}
				// At the limit no WebMail account exists, so the mail server user created above is
				// removed too.
				if (isLimited)
				{
					XMUser.DeleteUser(selValDomain.Name, txtXmailLogin.Value);
				}
			}
			AdminPanelUtils.SaveState("xmail_create_control", null, Page.Session);
			success = true;
		}
		catch (Exception exc)
		{
			Log.WriteException(exc);
			// Saving this control lets the next non-postback load refill the login the admin
			// typed.
			AdminPanelUtils.SaveState("xmail_create_control", this, Page.Session);
			AdminPanelUtils.SetPageErrorMessage(Page, "Failed to create new user account. <br />" + exc.Message);
		}
		if (success)
		{
			if (isLimited)
			{
				AdminPanelUtils.SaveState("SessPageErrorMessage", "User couldn't be created because max number of users allowed by your license exceeded.", Page.Session);
			}
			else
			{
				AdminPanelUtils.SaveState("SessPageReportMessage", "Create successful!", Page.Session);
			}
			Response.Redirect("default.aspx?plugin=Users", false);
		}
	}
}
