// Stand-in for the outside mail component (see MailBee.csproj): the MIME message types the project uses,
// kept as plain values and turned into (or read from) a MimeKit message at the edges.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MimeKit;

namespace MailBee.Mime
{
	public enum MailTransferEncoding { Raw7bit, Base64 }

	public enum NewAttachmentOptions { None }

	/// <summary>Normal: the message carries no priority header.</summary>
	public enum MailPriority { Normal }

	public class EmailAddress
	{
		public string Email = string.Empty;
		public string DisplayName = string.Empty;

		public EmailAddress() { }
		public EmailAddress(string email) { AsString = email; }
		public EmailAddress(string email, string displayName) { Email = email ?? string.Empty; DisplayName = displayName ?? string.Empty; }

		public static EmailAddress Parse(string address) { return new EmailAddress(address); }

		/// <summary>"Name" &lt;address&gt;, or the address alone; setting it parses such text.</summary>
		public string AsString
		{
			get { return ToMailbox().ToString(); }
			set
			{
				MailboxAddress box;
				if (!string.IsNullOrEmpty(value) && MailboxAddress.TryParse(value, out box)) { Email = box.Address; DisplayName = box.Name ?? string.Empty; }
				else { Email = value ?? string.Empty; DisplayName = string.Empty; }
			}
		}

		public override string ToString() { return AsString; }

		internal MailboxAddress ToMailbox() { return new MailboxAddress(DisplayName, Email); }
	}

	public class EmailAddressCollection : IEnumerable
	{
		internal readonly List<EmailAddress> Items = new List<EmailAddress>();

		public EmailAddressCollection() { }
		public EmailAddressCollection(string addresses) { AsString = addresses; }

		public static EmailAddressCollection Parse(string addresses) { return new EmailAddressCollection(addresses); }

		public IEnumerator GetEnumerator() { return Items.GetEnumerator(); }

		/// <summary>The addresses joined by ", "; setting it parses a comma or semicolon separated list.</summary>
		public string AsString
		{
			get { return string.Join(", ", Items.ConvertAll(a => a.AsString).ToArray()); }
			set
			{
				Items.Clear();
				InternetAddressList list;
				if (string.IsNullOrEmpty(value) || !InternetAddressList.TryParse(value.Replace(';', ','), out list)) return;
				foreach (MailboxAddress box in list.Mailboxes) Items.Add(new EmailAddress(box.Address, box.Name));
			}
		}

		public override string ToString() { return AsString; }

		internal InternetAddressList ToList()
		{
			InternetAddressList list = new InternetAddressList();
			foreach (EmailAddress a in Items) list.Add(a.ToMailbox());
			return list;
		}
	}

	public class TextBodyPart
	{
		public string ContentType = "text/plain";
		public string Charset = "utf-8";
		public MailTransferEncoding TransferEncoding;
		public string Text = string.Empty;
	}

	public class BodyPartCollection
	{
		internal readonly List<TextBodyPart> Items = new List<TextBodyPart>();

		public TextBodyPart Add(string contentType)
		{
			TextBodyPart part = new TextBodyPart { ContentType = contentType };
			Items.Add(part);
			return part;
		}
	}

	public class Attachment
	{
		public byte[] Data = new byte[0];
		public string FilenameOriginal = string.Empty;
		public string ContentType = "application/octet-stream";
		/// <summary>The file the attachment was saved to, once its holder saved it.</summary>
		public string SavedAs = string.Empty;
	}

	public class AttachmentCollection
	{
		internal readonly List<Attachment> Items = new List<Attachment>();

		public int Count { get { return Items.Count; } }
		public Attachment this[int index] { get { return Items[index]; } }

		public void Add(byte[] data, string filename, string contentId, string contentType, object headers, NewAttachmentOptions options, MailTransferEncoding encoding)
		{
			Items.Add(new Attachment { Data = data, FilenameOriginal = filename, ContentType = contentType ?? MimeTypes.GetMimeType(filename) });
		}

		/// <summary>Attaches the file at path under the name targetFilename.</summary>
		public void Add(string path, string targetFilename)
		{
			Add(File.ReadAllBytes(path), targetFilename, null, null, null, NewAttachmentOptions.None, MailTransferEncoding.Base64);
		}
	}

	/// <summary>How LoadMessage reads a message.</summary>
	public class MessageParserConfig
	{
		/// <summary>Take the header fields only: no bodies, no attachments.</summary>
		public bool ParseHeaderOnly;
	}

	public class MailMessage
	{
		private EmailAddress _from = new EmailAddress();
		private EmailAddressCollection _to = new EmailAddressCollection();
		private readonly BodyPartCollection _bodyParts = new BodyPartCollection();
		private readonly AttachmentCollection _attachments = new AttachmentCollection();

		public EmailAddress From { get { return _from; } set { _from = value ?? new EmailAddress(); } }
		public EmailAddressCollection To { get { return _to; } set { _to = value ?? new EmailAddressCollection(); } }
		public string Subject = string.Empty;
		public DateTime Date = DateTime.Now;
		public string Charset = "utf-8";
		public MailPriority Priority = MailPriority.Normal;
		public string BodyPlainText = string.Empty;
		public string BodyHtmlText = string.Empty;
		public BodyPartCollection BodyParts { get { return _bodyParts; } }
		public AttachmentCollection Attachments { get { return _attachments; } }
		public MessageParserConfig Parser { get; } = new MessageParserConfig();
		/// <summary>Whether the loaded message has attachments (known from a header-only load too).</summary>
		public bool HasAttachments;
		/// <summary>When the receiving server got it (its top Received field), else Date.</summary>
		public DateTime DateReceived = DateTime.Now;
		/// <summary>The size in bytes of the loaded message.</summary>
		public int Size;

		public void LoadMessage(string filename)
		{
			LoadMessage(File.ReadAllBytes(filename));
		}

		/// <summary>Fills the plain body from the HTML body; false when there is no HTML body.</summary>
		public bool MakePlainBodyFromHtmlBody()
		{
			if (string.IsNullOrEmpty(BodyHtmlText)) return false;
			string text = System.Text.RegularExpressions.Regex.Replace(BodyHtmlText, "<(br|/p|/div)[^>]*>", "\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
			BodyPlainText = System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", string.Empty));
			return true;
		}

		/// <summary>Takes the fields, bodies and attachments of the MIME message in data (as a server gave it).</summary>
		public void LoadMessage(byte[] data)
		{
			MimeMessage msg = MimeMessage.Load(new MemoryStream(data));
			MailboxAddress from = msg.From.Mailboxes.FirstOrDefault();
			_from = from != null ? new EmailAddress(from.Address, from.Name) : new EmailAddress();
			_to = new EmailAddressCollection();
			foreach (MailboxAddress box in msg.To.Mailboxes) _to.Items.Add(new EmailAddress(box.Address, box.Name));
			Subject = msg.Subject ?? string.Empty;
			Date = msg.Date.UtcDateTime;
			Size = data.Length;
			string received = msg.Headers[HeaderId.Received];
			DateTimeOffset receivedDate;
			DateReceived = received != null && MimeKit.Utils.DateUtils.TryParse(received.Substring(received.LastIndexOf(';') + 1), out receivedDate) ? receivedDate.UtcDateTime : Date;
			HasAttachments = msg.Attachments.Any();
			_attachments.Items.Clear();
			if (Parser.ParseHeaderOnly)
			{
				BodyPlainText = BodyHtmlText = string.Empty;
				return;
			}
			BodyPlainText = msg.TextBody ?? string.Empty;
			BodyHtmlText = msg.HtmlBody ?? string.Empty;
			foreach (MimePart part in msg.Attachments.OfType<MimePart>())
			{
				MemoryStream content = new MemoryStream();
				part.Content.DecodeTo(content);
				_attachments.Items.Add(new Attachment { Data = content.ToArray(), FilenameOriginal = part.FileName ?? string.Empty, ContentType = part.ContentType.MimeType });
			}
		}

		/// <summary>Builds the MimeKit message that a transport sends.</summary>
		public MimeMessage ToMimeMessage()
		{
			MimeMessage msg = new MimeMessage();
			msg.From.Add(_from.ToMailbox());
			msg.To.AddRange(_to.ToList());
			msg.Subject = Subject;
			msg.Date = Date;

			Multipart alternative = new Multipart("alternative");
			if (!string.IsNullOrEmpty(BodyPlainText)) alternative.Add(Text("text/plain", Charset, BodyPlainText));
			if (!string.IsNullOrEmpty(BodyHtmlText)) alternative.Add(Text("text/html", Charset, BodyHtmlText));
			foreach (TextBodyPart part in _bodyParts.Items) alternative.Add(Text(part.ContentType, part.Charset, part.Text));
			MimeEntity body = alternative.Count == 1 ? alternative[0] : alternative.Count == 0 ? (MimeEntity)Text("text/plain", Charset, string.Empty) : alternative;

			if (_attachments.Count > 0)
			{
				Multipart mixed = new Multipart("mixed") { body };
				foreach (Attachment a in _attachments.Items)
				{
					MimePart part = new MimePart(MimeKit.ContentType.Parse(a.ContentType));
					part.Content = new MimeContent(new MemoryStream(a.Data));
					part.ContentDisposition = new ContentDisposition(ContentDisposition.Attachment);
					part.ContentTransferEncoding = ContentEncoding.Base64;
					part.FileName = a.FilenameOriginal;
					mixed.Add(part);
				}
				body = mixed;
			}
			msg.Body = body;
			return msg;
		}

		private static TextPart Text(string contentType, string charset, string text)
		{
			TextPart part = new TextPart(MimeKit.ContentType.Parse(contentType).MediaSubtype);
			part.SetText(string.IsNullOrEmpty(charset) ? "utf-8" : charset, text ?? string.Empty);
			return part;
		}
	}
}

namespace MailBee.ImapMail
{
	/// <summary>An IMAP folder: the project names the type only (unused parameters).</summary>
	public class Folder
	{
	}
}
