namespace WebMail
{
	/// <summary>
	/// A mail folder of an account.
	/// </summary>
	public class Folder
	{
	}
}
