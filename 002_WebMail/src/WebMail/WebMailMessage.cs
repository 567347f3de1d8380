using System;
using System.Collections;
using MailBee.Mime;

namespace WebMail
{
	/// <summary>
	/// A message of an account, around the MIME message it was built from or read as. A message of a
	/// folder list carries only the header values of its row (no MailBeeMessage).
	/// </summary>
	public class WebMailMessage
	{
		/// <summary>The message's id in the database (awm_messages.id_msg).</summary>
		public int IDMsg { get; set; } = -1;
		/// <summary>The server's uid: the POP3 UIDL, or the IMAP UID as text.</summary>
		public string StrUid { get; set; } = string.Empty;
		public long IntUid { get; set; }
		public long IDFolderDB { get; set; } = -1;
		public string FolderFullName { get; set; } = string.Empty;
		/// <summary>A code page that overrides the message's charsets; -1: none.</summary>
		public int OverrideCharset { get; set; } = -1;
		public EmailAddress FromMsg { get; set; } = new EmailAddress();
		public EmailAddressCollection ToMsg { get; set; } = new EmailAddressCollection();
		public string Subject { get; set; } = string.Empty;
		/// <summary>UTC.</summary>
		public DateTime MsgDate { get; set; }
		/// <summary>Whether the message has attachments.</summary>
		public bool Attachments { get; set; }
		public long Size { get; set; }
		public bool Seen { get; set; }

		public WebMailMessage(Account account) { }

		/// <summary>The reminder sender's form: the data folder changes nothing.</summary>
		public WebMailMessage(Account account, string dataFolder) { }

		public MailMessage MailBeeMessage { get; private set; }

		/// <summary>
		/// Takes msg as this message's MIME content; folder is where it is stored (null for a new one).
		/// </summary>
		public void Init(MailMessage msg, bool fromStorage, Folder folder)
		{
			MailBeeMessage = msg;
			FromMsg = msg.From;
			ToMsg = msg.To;
			Subject = msg.Subject;
			MsgDate = msg.Date;
			Attachments = msg.Attachments.Count > 0;
			if (folder != null)
			{
				IDFolderDB = folder.ID;
				FolderFullName = folder.FullPath;
			}
		}
	}

	public class WebMailMessageCollection : CollectionBase
	{
		public void Add(WebMailMessage message)
		{
			List.Add(message);
		}

		public WebMailMessage this[int index]
		{
			get { return (WebMailMessage)List[index]; }
		}
	}

	/// <summary>How much of a message GetMessage reads; the storage keeps whole messages.</summary>
	public enum MessageMode
	{
		None = 0
	}
}
