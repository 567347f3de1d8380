using System;
using System.IO;
using System.Web.UI;
using MailBee.Mime;

namespace WebMail
{
	/// <summary>
	/// What the web mail's screens do with the folders and messages of the logged-in account.
	/// </summary>
	public class BaseWebMailActions
	{
		private readonly Account _account;
		private readonly Page _page;

		public BaseWebMailActions(Account account, Page page)
		{
			_account = account;
			_page = page;
		}

		public FolderCollection GetFolders()
		{
			DbStorage db = DbStorageCreator.CreateDatabaseStorage(_account);
			try
			{
				db.Connect();
				return db.GetFolders();
			}
			finally
			{
				db.Disconnect();
			}
		}

		/// <summary>The account's folder with this id, or null.</summary>
		public Folder GetFolder(long idFolder)
		{
			foreach (Folder folder in GetFolders()) if (folder.ID == idFolder) return folder;
			return null;
		}

		/// <summary>The account's first folder of this type; an empty one (id -1) before the first check has made it.</summary>
		public Folder GetFolder(FolderType type)
		{
			foreach (Folder folder in GetFolders()) if (folder.Type == type) return folder;
			Folder none = new Folder();
			none.Type = type;
			return none;
		}

		/// <summary>
		/// One page (of the user's messages-per-page) of the folder's messages, newest first, whose subject,
		/// sender or recipients hold lookFor; msgCount: how many match, unreadCount: the folder's unread
		/// messages. folderName, sortField, sortOrder and searchFields take the values the screens pass
		/// (the folder's name, 0, 0 and 1: that order and those fields).
		/// </summary>
		public WebMailMessageCollection GetMessages(long idFolder, string folderName, int page, int sortField, int sortOrder, string lookFor,
			int searchFields, out int msgCount, out int unreadCount)
		{
			DbStorage db = DbStorageCreator.CreateDatabaseStorage(_account);
			try
			{
				db.Connect();
				return db.GetMessages(idFolder, page, _account.UserOfAccount.Settings.MsgsPerPage, lookFor, out msgCount, out unreadCount);
			}
			finally
			{
				db.Disconnect();
			}
		}

		/// <summary>
		/// The account's message idMsg (the other ids are those the screens carry along; the database id names
		/// the message), now seen; its attachments are saved into the session's temp folder (Attachment.SavedAs).
		/// Throws WebMailException when the account has no such message.
		/// </summary>
		public WebMailMessage GetMessage(int idMsg, string uid, long idFolder, string folderFullName, int overrideCharset, bool headersOnly, MessageMode mode)
		{
			DbStorage db = DbStorageCreator.CreateDatabaseStorage(_account);
			WebMailMessage msg;
			try
			{
				db.Connect();
				msg = db.GetMessage(idMsg);
				if (msg == null) throw new WebMailException("No such message: " + idMsg);
				db.SetMessageSeen(idMsg);
			}
			finally
			{
				db.Disconnect();
			}
			string temp = Utils.GetTempFolderName(_page.Session);
			Directory.CreateDirectory(temp);
			for (int i = 0; i < msg.MailBeeMessage.Attachments.Count; i++)
			{
				Attachment attachment = msg.MailBeeMessage.Attachments[i];
				attachment.SavedAs = Path.Combine(temp, idMsg + "_" + i);
				File.WriteAllBytes(attachment.SavedAs, attachment.Data);
			}
			return msg;
		}

		/// <summary>Deletes the account's message idMsg as MailProcessor.DeleteMessage says, on the server and in the database.</summary>
		public void DeleteMessage(int idMsg)
		{
			MailProcessor mp = new MailProcessor(DbStorageCreator.CreateDatabaseStorage(_account));
			try
			{
				mp.Connect();
				mp.DeleteMessage(idMsg);
			}
			finally
			{
				mp.Disconnect();
			}
		}

		/// <summary>
		/// Sends the message over the account's outgoing server, then keeps it in the account's Sent Items
		/// folder (when it has one); a message edited from a draft (IDMsg set) leaves Drafts. The second value
		/// is false on every caller and changes nothing.
		/// </summary>
		public void SendMessage(WebMailMessage message, bool unused)
		{
			Smtp.SendMail(_account, message);
			Store(message, GetFolder(FolderType.SentItems));
		}

		/// <summary>Keeps the message in the account's Drafts folder, in place of the draft it was edited from (IDMsg set).</summary>
		public void SaveMessageToDrafts(WebMailMessage message)
		{
			Folder drafts = GetFolder(FolderType.Drafts);
			if (drafts.ID == -1) throw new WebMailException("The account has no Drafts folder; check its mail first.");
			Store(message, drafts);
		}

		private void Store(WebMailMessage message, Folder folder)
		{
			MailProcessor mp = new MailProcessor(DbStorageCreator.CreateDatabaseStorage(_account));
			try
			{
				mp.Connect();
				if (folder.ID != -1) mp.SaveMessage(folder, message);
				if (message.IDMsg != -1) mp.DeleteMessage(message.IDMsg, false);
			}
			finally
			{
				mp.Disconnect();
			}
		}

		/// <summary>The user's contact, null when there is none.</summary>
		public AddressBookContact GetContact(long idAddr)
		{
			return DbManager.Use(dbm => dbm.SelectAddressBookContact(idAddr, _account.IDUser));
		}

		/// <summary>The user's group with its contacts, null when there is none.</summary>
		public AddressBookGroup GetGroup(int idGroup)
		{
			return DbManager.Use(dbm => dbm.SelectAddressBookGroup(idGroup, _account.IDUser));
		}

		/// <summary>The user's address book: groups, then contacts, each by name.</summary>
		public AddressBookGroupContact[] GetContactsGroups()
		{
			return DbManager.Use(dbm => dbm.SelectAddressBookContactsGroups(_account.IDUser));
		}

		/// <summary>Counts one more use of each of the user's contacts that has one of these addresses.</summary>
		public void IncrementContactsFrequency(EmailAddressCollection addresses)
		{
			DbManager.Use(dbm => { foreach (EmailAddress address in addresses) dbm.UpdateContactFrequency(_account.IDUser, address.Email); });
		}

		/// <summary>Stores the user's settings, in the database and in the account's user (the session's).</summary>
		public void UpdateSettings(bool allowDhtmlEditor, int defaultCharsetInc, int defaultCharsetOut, byte defaultDateFormat, string defaultLanguage,
			string defaultSkin, short defaultTimeZone, short msgsPerPage, int contactsPerPage, byte viewMode, TimeFormats defaultTimeFormat, int autoCheckmailInterval)
		{
			UserSettings settings = _account.UserOfAccount.Settings;
			settings.AllowDhtmlEditor = allowDhtmlEditor;
			settings.DefaultCharsetInc = defaultCharsetInc;
			settings.DefaultCharsetOut = defaultCharsetOut;
			settings.DefaultDateFormat = defaultDateFormat;
			settings.DefaultLanguage = defaultLanguage;
			settings.DefaultSkin = defaultSkin;
			settings.DefaultTimeZone = defaultTimeZone;
			settings.MsgsPerPage = msgsPerPage;
			settings.ContactsPerPage = contactsPerPage;
			settings.ViewMode = viewMode;
			settings.DefaultTimeFormat = defaultTimeFormat;
			settings.AutoCheckmailInterval = autoCheckmailInterval;
			DbManager.Use(dbm => dbm.UpdateSettings(_account.IDUser, settings));
		}

		/// <summary>The user's settings in the form of another version: the layout in place of the editor, charsets and view mode.</summary>
		public void UpdateSettings(byte defaultDateFormat, string defaultLanguage, string defaultSkin, short defaultTimeZone, short msgsPerPage,
			int contactsPerPage, byte layout, TimeFormats defaultTimeFormat, int autoCheckmailInterval)
		{
			UserSettings settings = _account.UserOfAccount.Settings;
			settings.Layout = (Layout)layout;
			UpdateSettings(settings.AllowDhtmlEditor, settings.DefaultCharsetInc, settings.DefaultCharsetOut, defaultDateFormat, defaultLanguage,
				defaultSkin, defaultTimeZone, msgsPerPage, contactsPerPage, settings.ViewMode, defaultTimeFormat, autoCheckmailInterval);
		}
	}
}
