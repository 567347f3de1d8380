using System;
using System.Data;

namespace WebMail
{
	/// <summary>
	/// One mail account of a user (a row of awm_accounts).
	/// </summary>
	public class Account
	{
		public int ID { get; set; }
		public int IDUser { get; set; }
		public bool DefaultAccount { get; set; }
		public bool Deleted { get; set; }
		public string Email { get; set; } = string.Empty;
		public string FriendlyName { get; set; } = string.Empty;
		public bool UseFriendlyName { get; set; }
		public string MailIncomingHost { get; set; } = string.Empty;
		public int MailIncomingPort { get; set; }
		public string MailIncomingLogin { get; set; } = string.Empty;
		public string MailIncomingPassword { get; set; } = string.Empty;
		public string MailOutgoingHost { get; set; } = string.Empty;
		public int MailOutgoingPort { get; set; }
		public string MailOutgoingLogin { get; set; } = string.Empty;
		public string MailOutgoingPassword { get; set; } = string.Empty;
		public bool MailOutgoingAuthentication { get; set; }
		public bool GetMailAtLogin { get; set; }
		public int IDDomain { get; set; }
		public IncomingMailProtocol MailIncomingProtocol { get; set; } = IncomingMailProtocol.Imap4;
		public MailMode MailMode { get; set; }
		/// <summary>The text the account puts under the mail it writes.</summary>
		public string Signature { get; set; } = string.Empty;
		public User UserOfAccount { get; set; }
		/// <summary>The separator of the account's folder names on its server.</summary>
		public string Delimiter { get; set; } = ".";
		public long MailboxSize { get; set; }
		public bool MailingList { get; set; }
		public int MailsOnServerDays { get; set; }
		public SignatureType SignatureType { get; set; }
		public SignatureOptions SignatureOptions { get; set; }

		/// <summary>
		/// The account id (of the user idUser; -1: of any user) whose deleted (disabled) flag is deleted, with its
		/// user and the user's settings; null when there is none.
		/// </summary>
		public static Account LoadFromDb(int id, int idUser, bool deleted)
		{
			Account acct = LoadFromDb(id, idUser);
			return (acct != null && acct.Deleted == deleted) ? acct : null;
		}

		/// <summary>The account id (of the user idUser; -1: of any user), enabled or not; null when there is none.</summary>
		public static Account LoadFromDb(int id, int idUser)
		{
			return DbManager.Use(dbm =>
			{
				Account acct = dbm.SelectAccountData(id);
				if (acct == null || (idUser != -1 && acct.IDUser != idUser)) return null;
				acct.UserOfAccount = dbm.SelectUser(acct.IDUser);
				return acct;
			});
		}

		/// <summary>Saves the account's fields, and with updateSettings its user's settings.</summary>
		public void Update(bool updateSettings)
		{
			DbManager.Use(dbm =>
			{
				dbm.UpdateAccount(this);
				if (updateSettings && UserOfAccount != null) dbm.UpdateUserSettings(UserOfAccount);
			});
		}

		/// <summary>Deletes the account with its folders and messages.</summary>
		public static void DeleteFromDb(Account acct)
		{
			DbManager.Use(dbm => dbm.DeleteAccount(acct.ID));
		}

		/// <summary>Deletes the account with its folders and messages.</summary>
		public void Delete()
		{
			DeleteFromDb(this);
		}

		/// <summary>Deletes the account's user and its settings.</summary>
		public void DeleteUser()
		{
			User.DeleteUser(IDUser);
		}

		/// <summary>The account (of any user), enabled or not; null when there is none.</summary>
		public static Account GetAccount(int idAcct)
		{
			return LoadFromDb(idAcct, -1);
		}

		/// <summary>
		/// Moves the accounts whose addresses are of the domain domainName (of the user idUser; -1: of
		/// any user) from the domain id oldIdDomain to newIdDomain.
		/// </summary>
		public static void UpdateAccountsByDomain(string domainName, int oldIdDomain, int newIdDomain, int idUser)
		{
			DbManager.Use(dbm => dbm.UpdateAccountsDomain(domainName, oldIdDomain, newIdDomain, idUser));
		}

		/// <summary>
		/// Loads the account from the database of the settings in dataFolder (for programs outside the
		/// web site); null when there is no such account of that user.
		/// </summary>
		public static Account GetAccount(int idAcct, int idUser, string dataFolder)
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(dataFolder);
			try
			{
				dbm.Connect();
				Account acct = dbm.SelectAccountData(idAcct);
				return (acct != null && acct.IDUser == idUser) ? acct : null;
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		internal static Account Parse(DataRow row)
		{
			Account acct = new Account();
			acct.ID = Convert.ToInt32(row["id_acct"]);
			acct.IDUser = Convert.ToInt32(row["id_user"]);
			acct.DefaultAccount = Convert.ToBoolean(row["def_acct"]);
			acct.Deleted = Convert.ToBoolean(row["deleted"]);
			acct.Email = row["email"].ToString();
			acct.FriendlyName = row["friendly_nm"].ToString();
			acct.UseFriendlyName = Convert.ToBoolean(row["use_friendly_nm"]);
			acct.MailIncomingHost = row["mail_inc_host"].ToString();
			acct.MailIncomingPort = Convert.ToInt32(row["mail_inc_port"]);
			acct.MailIncomingLogin = row["mail_inc_login"].ToString();
			acct.MailIncomingPassword = row["mail_inc_pass"].ToString();
			acct.MailOutgoingHost = row["mail_out_host"].ToString();
			acct.MailOutgoingPort = Convert.ToInt32(row["mail_out_port"]);
			acct.MailOutgoingLogin = row["mail_out_login"].ToString();
			acct.MailOutgoingPassword = row["mail_out_pass"].ToString();
			acct.MailOutgoingAuthentication = Convert.ToBoolean(row["mail_out_auth"]);
			acct.GetMailAtLogin = Convert.ToBoolean(row["getmail_at_login"]);
			acct.IDDomain = Convert.ToInt32(row["id_domain"]);
			acct.MailIncomingProtocol = (IncomingMailProtocol)Convert.ToInt32(row["mail_protocol"]);
			acct.MailMode = (MailMode)Convert.ToInt32(row["mail_mode"]);
			acct.Signature = row["signature"].ToString();
			acct.MailboxSize = Convert.ToInt64(row["mailbox_size"]);
			acct.MailingList = Convert.ToBoolean(row["mailing_list"]);
			return acct;
		}
	}

	/// <summary>awm_accounts.mail_mode: what a POP3 check does with the messages it downloaded.</summary>
	public enum MailMode
	{
		DeleteMessagesFromServer = 0,
		LeaveMessagesOnServer = 1
	}

	public enum DefaultOrder
	{
		DateDesc = 0
	}

	/// <summary>awm_accounts.signature_type</summary>
	public enum SignatureType
	{
		Plain = 1
	}

	/// <summary>awm_accounts.signature_opt</summary>
	public enum SignatureOptions
	{
		DontAddSignature = 0
	}

	public enum FolderSyncType
	{
		DontSync = 0,
		DirectMode = 1
	}
}
