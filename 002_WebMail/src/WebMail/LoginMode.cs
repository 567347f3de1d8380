namespace WebMail
{
	/// <summary>
	/// How the web mail's login form asks for the login: all fields, the login field hidden, or the
	/// e-mail field hidden (with the domain shown after the login field and/or the login taken as
	/// login@domain).
	/// </summary>
	public enum LoginMode
	{
		Default = 0,
		HideLoginFieldLoginIsEmail = 1,
		HideLoginFieldLoginIsAccount = 2,
		HideEmailField = 3,
		HideEmailFieldDisplayDomainAfterLogin = 4,
		HideEmailFieldLoginIsLoginAndDomain = 5,
		HideEmailFieldDisplayDomainAfterLoginAndLoginIsLoginAndDomain = 6
	}
}
