/*
 * The web mail user form of the users screen (plugins/Users/user-wm-edit.ascx): with Update the
 * account AccountID is shown and saved; without, a new user with one account is created in the
 * selected web mail domain ("[Users not in domain]": in none), its mail servers taken from the
 * domain's settings or else the common ones. A new user counts against the licensed users as in
 * user_create.
 */
using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebMail;

public class user_webmail_edit : UserControl
{
	private int _accountID = -1;
	public int AccountID
	{
		get { return _accountID; }
		set { _accountID = value; }
	}

	private bool _update;
	public bool Update
	{
		get { return _update; }
		set { _update = value; }
	}

	protected HtmlInputText txtEmail;
	protected HtmlInputText txtIncomingLogin;
	protected HtmlInputPassword txtIncomingPassword;
	protected HtmlSelect selIncomingProtocol;
	protected HtmlInputText txtIncomingHost;
	protected HtmlInputText txtIncomingPort;
	protected HtmlInputText txtOutgoingHost;
	protected HtmlInputText txtOutgoingPort;
	protected HtmlInputCheckBox chkOutgoingAuth;
	protected Button SaveButton;

	protected void Page_Load(object sender, EventArgs e)
	{
		if (Page.IsPostBack)
		{
			return;
		}
		if (_update)
		{
			Account acct = Account.LoadFromDb(_accountID, -1);
			txtEmail.Value = acct.Email;
			txtIncomingLogin.Value = acct.MailIncomingLogin;
			selIncomingProtocol.Value = ((int)acct.MailIncomingProtocol).ToString();
			txtIncomingHost.Value = acct.MailIncomingHost;
			txtIncomingPort.Value = acct.MailIncomingPort.ToString();
			txtOutgoingHost.Value = acct.MailOutgoingHost;
			txtOutgoingPort.Value = acct.MailOutgoingPort.ToString();
			chkOutgoingAuth.Checked = acct.MailOutgoingAuthentication;
			return;
		}
		Domain domain = SelectedDomain();
		WebmailSettings settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
		selIncomingProtocol.Value = ((int)(domain != null ? domain.Settings_mail_protocol : settings.IncomingMailProtocol)).ToString();
		txtIncomingHost.Value = domain != null ? domain.Settings_mail_inc_host : settings.IncomingMailServer;
		txtIncomingPort.Value = (domain != null ? domain.Settings_mail_inc_port : settings.IncomingMailPort).ToString();
		txtOutgoingHost.Value = domain != null ? domain.Settings_mail_out_host : settings.OutgoingMailServer;
		txtOutgoingPort.Value = (domain != null ? domain.Settings_mail_out_port : settings.OutgoingMailPort).ToString();
		chkOutgoingAuth.Checked = domain != null ? domain.Settings_mail_out_auth : settings.ReqSmtpAuth;
	}

	/// <summary>The selected web mail domain; null for the users not in a domain.</summary>
	private Domain SelectedDomain()
	{
		object selected = AdminPanelUtils.LoadState("selectedDomain", Page.Session);
		string name = AdminPanelUtils.ParseSelectedValue(selected == null ? string.Empty : selected.ToString()).Name;
		return name == "all" ? null : Domain.LoadFromDb(name);
	}

	protected void SaveButton_Click(object sender, EventArgs e)
	{
		try
		{
			IncomingMailProtocol protocol = (IncomingMailProtocol)int.Parse(selIncomingProtocol.Value);
			int incomingPort = int.Parse(txtIncomingPort.Value);
			int outgoingPort = int.Parse(txtOutgoingPort.Value);
			if (_update)
			{
				Account acct = Account.LoadFromDb(_accountID, -1);
				acct.Email = txtEmail.Value;
				acct.MailIncomingLogin = txtIncomingLogin.Value;
				if (txtIncomingPassword.Value.Length > 0) acct.MailIncomingPassword = txtIncomingPassword.Value;
				acct.MailIncomingProtocol = protocol;
				acct.MailIncomingHost = txtIncomingHost.Value;
				acct.MailIncomingPort = incomingPort;
				acct.MailOutgoingHost = txtOutgoingHost.Value;
				acct.MailOutgoingPort = outgoingPort;
				acct.MailOutgoingAuthentication = chkOutgoingAuth.Checked;
				acct.Update(false);
				AdminPanelUtils.SaveState("SessPageReportMessage", "Update successful!", Page.Session);
			}
			else
			{
				WebmailSettings settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
				int licensesNumber = Utils.GetLicensesNum(settings.LicenseKey);
				if (licensesNumber > 0 && User.GetUsersCountNotDel() >= licensesNumber)
				{
					AdminPanelUtils.SetPageErrorMessage(Page, "User couldn't be created because max number of users allowed by your license exceeded.");
					return;
				}
				Domain domain = SelectedDomain();
				User newuser = User.CreateUser(false);
				try
				{
					newuser.CreateAccount(true, false, txtEmail.Value, protocol, txtIncomingHost.Value, txtIncomingLogin.Value,
						txtIncomingPassword.Value, incomingPort, txtOutgoingHost.Value, "", "", outgoingPort, chkOutgoingAuth.Checked, "",
						false, DefaultOrder.DateDesc, false, MailMode.LeaveMessagesOnServer, 10, string.Empty, SignatureType.Plain,
						SignatureOptions.DontAddSignature, "/", 0, FolderSyncType.DontSync, false, domain != null ? domain.ID : 0, false, -1, "");
				}
				catch (WebMailException)
				{
					newuser.Delete();
					throw;
				}
				AdminPanelUtils.SaveState("SessPageReportMessage", "Create successful!", Page.Session);
			}
			Response.Redirect("default.aspx?plugin=Users", false);
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, ex.Message);
		}
	}
}
