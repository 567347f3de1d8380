namespace WebMail
{
	/// <summary>Whether sent mail is saved: always, or by default on or off.</summary>
	public enum SaveMail : short
	{
		Always = 0,
		DefaultOn = 1,
		DefaultOff = 2
	}
}
