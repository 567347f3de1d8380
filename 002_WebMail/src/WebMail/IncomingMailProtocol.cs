namespace WebMail
{
	public enum IncomingMailProtocol
	{
		Pop3 = 0,
		Imap4 = 1,
		WMServer = 2
	}
}
