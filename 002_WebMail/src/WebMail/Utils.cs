using System;
using System.Collections;
using System.Configuration;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.SessionState;
using CheckKey;

namespace WebMail
{
	public class Utils
	{
		/// <summary>
		/// The data folder: Settings.DataFolder when a program outside the site set it, else the
		/// web.config value dataFolderPath, taken from the site's root when it is relative.
		/// </summary>
		public static string GetDataFolderPath()
		{
			if (Settings.DataFolder != null) return Settings.DataFolder;
			string path = ConfigurationManager.AppSettings["dataFolderPath"] ?? "App_Data";
			if (!Path.IsPathRooted(path) && HttpRuntime.AppDomainAppPath != null)
			{
				path = Path.Combine(HttpRuntime.AppDomainAppPath, path);
			}
			return path;
		}

		/// <summary>Days left of a valid trial key, else -1.</summary>
		public static int GetTrialDaysLeft(string licenseKey)
		{
			Key key = new Key(licenseKey);
			return key.IsValid && key.IsTrial ? key.DaysLeft : -1;
		}

		/// <summary>The number of users a valid key allows (0: no key, or no limit).</summary>
		public static int GetLicensesNum(string licenseKey)
		{
			Key key = new Key(licenseKey);
			return key.IsValid ? key.LimitsCount : 0;
		}

		public static string GetLogFilePath()
		{
			return Path.Combine(Path.Combine(GetDataFolderPath(), "logs"), "log.txt");
		}

		/// <summary>The web mail's folder, as the admin panel sets it.</summary>
		public static string SettingsPath { get; set; }

		/// <summary>The text of the file ("" when there is none).</summary>
		public static string LoadFromFile(string path, Encoding encoding)
		{
			return File.Exists(path) ? File.ReadAllText(path, encoding) : string.Empty;
		}

		/// <summary>The text of count bytes of the file from offset on.</summary>
		public static string LoadFromFile(string path, Encoding encoding, int offset, int count)
		{
			using (FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
			{
				byte[] bytes = new byte[count];
				stream.Seek(offset, SeekOrigin.Begin);
				int read = stream.Read(bytes, 0, count);
				return encoding.GetString(bytes, 0, read);
			}
		}

		/// <summary>Empties the log file.</summary>
		public static void ClearLog()
		{
			string path = GetLogFilePath();
			if (File.Exists(path)) File.WriteAllText(path, string.Empty);
		}

		/// <summary>
		/// Text as the database returns it; the storage keeps text as it is.
		/// </summary>
		public static string ConvertFromDBString(DbManager dbm, string value)
		{
			return value;
		}

		public static string EncodeHtml(string value)
		{
			return HttpUtility.HtmlEncode(value);
		}

		/// <summary>
		/// A reversible encoding of a password (Base64 of its UTF-8 bytes), as the auto-login cookie hashes it.
		/// </summary>
		public static string EncodePassword(string password)
		{
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(password ?? string.Empty));
		}

		/// <summary>The MD5 of the text's UTF-8 bytes in lower-case hex.</summary>
		public static string GetMD5DigestHexString(string text)
		{
			using (MD5 md5 = MD5.Create())
			{
				return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", string.Empty).ToLowerInvariant();
			}
		}

		/// <summary>The text of an HTML body: line breaks for br, p and div, tags dropped, entities decoded.</summary>
		public static string ConvertHtmlToPlain(string html)
		{
			string text = Regex.Replace(html ?? string.Empty, @"<(script|style)[^>]*>.*?</\1>", string.Empty, RegexOptions.IgnoreCase | RegexOptions.Singleline);
			text = Regex.Replace(text, @"<(br|/p|/div)[^>]*>", "\n", RegexOptions.IgnoreCase);
			return HttpUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", string.Empty));
		}

		/// <summary>
		/// HTML that shows the plain text as it is: encoded, line breaks as br. makeLinks and linkTarget are
		/// for turning addresses into links, which no caller asks for (false).
		/// </summary>
		public static string MakeHtmlBodyFromPlainBody(string plainBody, bool makeLinks, string linkTarget)
		{
			return HttpUtility.HtmlEncode(plainBody ?? string.Empty).Replace("\r\n", "\n").Replace("\n", "<br />");
		}

		/// <summary>
		/// The site-relative link of download-attachment.aspx for an attachment saved into the session's temp
		/// folder (Attachment.SavedAs). The page always sends it as a file to save: inline is false on every caller.
		/// </summary>
		public static string GetAttachmentDownloadLink(MailBee.Mime.Attachment attachment, bool inline)
		{
			return "download-attachment.aspx?temp_filename=" + HttpUtility.UrlEncode(Path.GetFileName(attachment.SavedAs))
				+ "&filename=" + HttpUtility.UrlEncode(attachment.FilenameOriginal);
		}

		/// <summary>The folder's name in the site's language for Inbox, Sent Items, Drafts and Trash; else its own name.</summary>
		public static string GetLocalizedFolderNameByType(Folder folder)
		{
			if (folder.Type == FolderType.Custom) return folder.Name;
			return new WebmailResourceManagerCreator().CreateResourceManager().GetString("Folder" + folder.Type);
		}

		public static Encoding GetEncodingByCodePage(int codePage)
		{
			return Encoding.GetEncoding(codePage);
		}

		/// <summary>
		/// The message's text (its plain body, else its HTML body as text) under a line with its sender and
		/// date in the account's time zone, each of its lines quoted with "&gt; ".
		/// </summary>
		public static string GetMessagePlainReplyToBody(Account account, MailBee.Mime.MailMessage msg)
		{
			string body = (msg.BodyPlainText.Length > 0) ? msg.BodyPlainText : ConvertHtmlToPlain(msg.BodyHtmlText);
			return msg.From.AsString + " wrote on " + new DateFormatting(account, msg.Date).FullDate + ":\n"
				+ Regex.Replace(body.Replace("\r\n", "\n").TrimEnd(), "^", "> ", RegexOptions.Multiline);
		}

		/// <summary>The folder of the session's temporary files (attachments of the messages it opened).</summary>
		public static string GetTempFolderName(HttpSessionState session)
		{
			return Path.Combine(Path.Combine(GetDataFolderPath(), "temp"), session.SessionID);
		}

		/// <summary>The parts of text between the separators.</summary>
		public static ArrayList Split(string text, string separator)
		{
			return new ArrayList(text.Split(new string[] { separator }, StringSplitOptions.None));
		}

		public static void ReverseCollection(ref CollectionBase collection)
		{
			IList list = collection;
			for (int i = 0, j = list.Count - 1; i < j; i++, j--)
			{
				object item = list[i];
				list[i] = list[j];
				list[j] = item;
			}
		}

		/// <summary>The display names of the addresses (the address where there is none), comma separated.</summary>
		public static string GetAddressesFriendlyName(MailBee.Mime.EmailAddressCollection addresses)
		{
			ArrayList names = new ArrayList();
			foreach (MailBee.Mime.EmailAddress address in addresses)
			{
				names.Add(string.IsNullOrEmpty(address.DisplayName) ? address.Email : address.DisplayName);
			}
			return string.Join(", ", (string[])names.ToArray(typeof(string)));
		}

		/// <summary>e.g. "512B", "3KB", "2MB"</summary>
		public static string GetFriendlySize(long size)
		{
			if (size < 1024) return size + "B";
			if (size < 1024 * 1024) return Math.Round(size / 1024.0) + "KB";
			return Math.Round(size / (1024.0 * 1024.0)) + "MB";
		}

		/// <summary>The text as the value of an HTML attribute in double quotes.</summary>
		public static string AttributeQuote(string text)
		{
			return HttpUtility.HtmlAttributeEncode(text);
		}

		/// <summary>The text inside a JavaScript string in double quotes.</summary>
		public static string EncodeJsSaveString(string text)
		{
			return HttpUtility.JavaScriptStringEncode(text);
		}
	}
}
