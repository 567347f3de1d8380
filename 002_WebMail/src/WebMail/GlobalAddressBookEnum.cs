namespace WebMail
{
	/// <summary>Whom the global address book shows: nobody, the users of the system or of the domain.</summary>
	public enum GlobalAddressBookEnum
	{
		Off = 0,
		SystemWide = 1,
		DomainWide = 2
	}
}
