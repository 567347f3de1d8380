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
			return acct;
		}
	}
}
