using MailBee.Mime;

namespace WebMail
{
	/// <summary>
	/// A message of an account, around the MIME message it was built from or read as.
	/// </summary>
	public class WebMailMessage
	{
		protected Account _account;
		protected string _dataFolder;
		protected MailMessage _mailBeeMessage;

		public WebMailMessage(Account account) : this(account, null) { }

		/// <summary>
		/// dataFolder: the data folder of a program outside the web site.
		/// </summary>
		public WebMailMessage(Account account, string dataFolder)
		{
			_account = account;
			_dataFolder = dataFolder;
		}

		public MailMessage MailBeeMessage
		{
			get { return _mailBeeMessage; }
		}

		/// <summary>
		/// Takes msg as this message's MIME content; folder is where it is stored (null for a new one).
		/// </summary>
		public void Init(MailMessage msg, bool fromStorage, Folder folder)
		{
			_mailBeeMessage = msg;
		}
	}
}
