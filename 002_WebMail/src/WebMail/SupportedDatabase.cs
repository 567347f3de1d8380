namespace WebMail
{
	public enum SupportedDatabase
	{
		MsSqlServer = 0,
		MySql = 1,
		MsAccess = 2
	}
}
