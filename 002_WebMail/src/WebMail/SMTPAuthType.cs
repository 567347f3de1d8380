namespace WebMail
{
	/// <summary>
	/// How the outgoing mail server is logged in to: not at all, as the user (the flat settings'
	/// ReqSmtpAuth and a domain's settings_mail_out_auth when they are true), or with its own login.
	/// </summary>
	public enum SMTPAuthType
	{
		NoAuth = 0,
		AuthNone = NoAuth,
		AuthCurrentUser = 1,
		AuthLogin = 2
	}
}
