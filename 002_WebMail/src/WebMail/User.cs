using System;
using System.Collections.Generic;

namespace WebMail
{
	/// <summary>
	/// A user of the web mail (a row of a_users) with the settings of awm_settings.
	/// </summary>
	public class User
	{
		public int ID { get; set; }
		public bool Deleted { get; set; }
		public UserSettings Settings { get; set; } = new UserSettings();

		public AccountCollection GetUserAccounts()
		{
			AccountCollection accounts = DbManager.Use(dbm => dbm.SelectUserAccounts(ID));
			foreach (Account acct in accounts) acct.UserOfAccount = this;
			return accounts;
		}

		/// <summary>A new user (with its settings row); deleted: counted out of the users.</summary>
		public static User CreateUser(bool deleted)
		{
			return DbManager.Use(dbm => dbm.InsertUser(deleted));
		}

		/// <summary>A new user, counted among the users.</summary>
		public static User CreateUser()
		{
			return CreateUser(false);
		}

		/// <summary>
		/// Adds the user's default account (the form of another version): the values that no column of
		/// awm_accounts keeps (updateToExisting, serverSideSieveSupport, the description, messages per
		/// page, the folder sync options and the mailing list's limits) are not kept.
		/// </summary>
		public Account CreateAccount(bool updateToExisting, bool serverSideSieveSupport, string email, IncomingMailProtocol mailIncProtocol,
			string mailIncHost, string mailIncLogin, string mailIncPassword, int mailIncPort, string mailOutHost, string mailOutLogin,
			string mailOutPassword, int mailOutPort, SMTPAuthType mailOutAuth, string accountDesc, DefaultOrder defaultOrder, bool getMailAtLogin,
			MailMode mailMode, int msgsPerPage, string friendlyName, SignatureType signatureType, SignatureOptions signatureOptions,
			string delimiter, int mailboxSize, FolderSyncType syncType, int folderSyncAllOnDemand, bool mailingList, int mailingListMaxMsgSize,
			string mailingListSubject)
		{
			return CreateAccount(true, false, email, mailIncProtocol, mailIncHost, mailIncLogin, mailIncPassword, mailIncPort, mailOutHost,
				mailOutLogin, mailOutPassword, mailOutPort, mailOutAuth != SMTPAuthType.NoAuth, friendlyName, friendlyName.Length > 0,
				defaultOrder, getMailAtLogin, mailMode, 0, string.Empty, signatureType, signatureOptions, delimiter, mailboxSize, syncType,
				false, 0, mailingList, 0, string.Empty);
		}

		/// <summary>
		/// Adds an account to the user; the folder sync type and the internal flag are not kept (the
		/// account's folders come with its first mail check).
		/// </summary>
		public Account CreateAccount(bool defAcct, bool deleted, string email, IncomingMailProtocol mailIncProtocol, string mailIncHost,
			string mailIncLogin, string mailIncPassword, int mailIncPort, string mailOutHost, string mailOutLogin, string mailOutPassword,
			int mailOutPort, bool mailOutAuth, string friendlyName, bool useFriendlyName, DefaultOrder defaultOrder, bool getMailAtLogin,
			MailMode mailMode, short mailsOnServerDays, string signature, SignatureType signatureType, SignatureOptions signatureOptions,
			string delimiter, int mailboxSize, FolderSyncType syncType, bool isInternal, int idDomain, bool mailingList, int imapQuota, string nameSpace)
		{
			int id = DbManager.Use(dbm => dbm.InsertAccount(ID, defAcct, deleted, email, mailIncProtocol, mailIncHost, mailIncLogin, mailIncPassword,
				mailIncPort, mailOutHost, mailOutLogin, mailOutPassword, mailOutPort, mailOutAuth, friendlyName, useFriendlyName,
				defaultOrder, getMailAtLogin, mailMode, mailsOnServerDays, signature, signatureType, signatureOptions, delimiter,
				mailboxSize, idDomain, mailingList, imapQuota, nameSpace));
			Account acct = Account.LoadFromDb(id, ID);
			acct.UserOfAccount = this;
			return acct;
		}

		/// <summary>Deletes the user with its accounts.</summary>
		public void Delete()
		{
			foreach (Account acct in GetUserAccounts()) Account.DeleteFromDb(acct);
			DeleteUser(ID);
		}

		/// <summary>Deletes the user and its settings.</summary>
		public static void DeleteUser(int idUser)
		{
			DbManager.Use(dbm => dbm.DeleteUser(idUser));
		}

		public static int GetAllUsersCount()
		{
			return DbManager.Use(dbm => dbm.SelectUsersCount(false));
		}

		/// <summary>The users not deleted.</summary>
		public static int GetUsersCountNotDel()
		{
			return DbManager.Use(dbm => dbm.SelectUsersCount(true));
		}

		/// <summary>The size of the user's mailboxes (-1: of all users).</summary>
		public static long GetUserMailboxsSize(int idUser)
		{
			return DbManager.Use(dbm => dbm.SelectMailboxesSize(idUser));
		}

		/// <summary>
		/// Applies the licensed number of users: the accounts of the users past the first licensesNum
		/// (by id) are disabled. 0 licences sets no limit.
		/// </summary>
		public static void UpdateUsersByLicences(int licensesNum)
		{
			if (licensesNum <= 0)
			{
				return;
			}
			DbManager.Use(dbm => dbm.DisableAccountsPastUsers(licensesNum));
		}
	}

	/// <summary>
	/// The settings of a user (awm_settings); a user without a row has the site's defaults.
	/// </summary>
	public class UserSettings
	{
		public short MsgsPerPage { get; set; } = 20;
		/// <summary>An id of WebMail.Constants.TimeZones.</summary>
		public short DefaultTimeZone { get; set; }
		public bool AllowDhtmlEditor { get; set; } = true;
		/// <summary>Code pages of the charsets of incoming mail and of the mail the user writes.</summary>
		public int DefaultCharsetInc { get; set; } = 65001;
		public int DefaultCharsetOut { get; set; } = 65001;
		public byte DefaultDateFormat { get; set; }
		public string DefaultLanguage { get; set; } = "English";
		public string DefaultSkin { get; set; } = "AllaVo";
		public int ContactsPerPage { get; set; } = 20;
		public byte ViewMode { get; set; }
		/// <summary>The clock of the calendar's times.</summary>
		public TimeFormats DefaultTimeFormat { get; set; }
		public int AutoCheckmailInterval { get; set; }
		public DateTime LastLogin { get; set; }
		/// <summary>The user's mailbox size limit.</summary>
		public long MailboxLimit { get; set; }
		/// <summary>Where the message pane is (awm_settings.layout).</summary>
		public Layout Layout { get; set; }
	}

	/// <summary>awm_settings.def_time_fmt</summary>
	public enum TimeFormats
	{
		F12 = 0,
		F24 = 1
	}

	public class AccountCollection : List<Account>
	{
	}
}
