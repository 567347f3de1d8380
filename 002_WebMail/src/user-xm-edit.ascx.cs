/*
 * The mail server user form of the users screen (plugins/Users/user-xm-edit.ascx): the password of
 * a user of the selected mail server domain, given by its mailbox name (type xm) or by the id of
 * its web mail account (type xma, whose incoming login is the mailbox name); it is set on the mail
 * server and, for an account, in the database too.
 */
using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebMail;

public class user_xwebmail_edit : UserControl
{
	private string _accountID = string.Empty;
	public string AccountID
	{
		get { return _accountID; }
		set { _accountID = value; }
	}

	private string _accountType = string.Empty;
	public string AccountType
	{
		get { return _accountType; }
		set { _accountType = value; }
	}

	protected string _mailbox = string.Empty;
	protected string _domain = string.Empty;
	private Account _account;

	protected HtmlInputPassword txtXmailPassword;
	protected Button SaveButton;

	protected void Page_Load(object sender, EventArgs e)
	{
		object selected = AdminPanelUtils.LoadState("selectedDomain", Page.Session);
		_domain = AdminPanelUtils.ParseSelectedValue(selected == null ? string.Empty : selected.ToString()).Name;
		_mailbox = _accountID;
		if (_accountType == "xma")
		{
			_account = Account.LoadFromDb(int.Parse(_accountID), -1);
			_mailbox = _account.MailIncomingLogin;
		}
	}

	protected void SaveButton_Click(object sender, EventArgs e)
	{
		try
		{
			XMUser.SetPassword(_domain, _mailbox, txtXmailPassword.Value);
			if (_account != null)
			{
				_account.MailIncomingPassword = txtXmailPassword.Value;
				_account.Update(false);
			}
			AdminPanelUtils.SaveState("SessPageReportMessage", "Update successful!", Page.Session);
			Response.Redirect("default.aspx?plugin=Users", false);
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, ex.Message);
		}
	}
}
