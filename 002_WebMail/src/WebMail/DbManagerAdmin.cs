using System;
using System.Collections.Generic;
using System.Data;

namespace WebMail
{
	/// <summary>
	/// The admin panel's queries: users and their accounts, domains, subadmins and their domains.
	/// </summary>
	public partial class DbManager
	{
		private static readonly string[] AccountOrders = { "email", "mailing_list", "last_login", "logins_count", "mailbox_size" };

		private const string AdminAccounts = @"FROM #__awm_accounts a INNER JOIN #__a_users u ON u.id_user = a.id_user
			LEFT JOIN #__awm_settings s ON s.id_user = a.id_user
			WHERE u.deleted = 0 AND a.id_domain = @id_domain AND a.email LIKE @condition";

		/// <summary>The accounts of the users not deleted in the domain (0: in none) whose address holds condition.</summary>
		public long GetAccountsCountNotDel(string condition, int idDomain)
		{
			return Convert.ToInt64(ExecuteScalar("SELECT COUNT(*) " + AdminAccounts, "@id_domain", idDomain, "@condition", Like(condition)));
		}

		/// <summary>A page of those accounts, sorted by orderBy (one of AccountOrders, else email), with their users' settings.</summary>
		public AccountCollection SelectAccountsAdminReader(int page, int pageSize, string orderBy, bool asc, string condition, int idDomain)
		{
			string order = Array.IndexOf(AccountOrders, orderBy) >= 0 ? orderBy : "email";
			DataTable table = ExecuteQuery("SELECT a.*, s.last_login, COALESCE(s.mailbox_limit, 0) AS mailbox_limit " + AdminAccounts +
				" ORDER BY " + order + (asc ? " ASC" : " DESC") + ", a.id_acct LIMIT @offset, @count",
				"@id_domain", idDomain, "@condition", Like(condition), "@offset", Math.Max(page - 1, 0) * pageSize, "@count", pageSize);
			AccountCollection accounts = new AccountCollection();
			foreach (DataRow row in table.Rows)
			{
				Account acct = Account.Parse(row);
				acct.UserOfAccount = new User { ID = acct.IDUser };
				if (row["last_login"] != DBNull.Value) acct.UserOfAccount.Settings.LastLogin = Convert.ToDateTime(row["last_login"]);
				acct.UserOfAccount.Settings.MailboxLimit = Convert.ToInt64(row["mailbox_limit"]);
				accounts.Add(acct);
			}
			return accounts;
		}

		private static string Like(string condition)
		{
			return "%" + (condition ?? string.Empty).Trim().Replace("\\", "\\\\").Replace("%", "\\%").Replace("_", "\\_") + "%";
		}

		/// <summary>The size of the mailboxes of the user (-1: of all users).</summary>
		public long SelectMailboxesSize(int idUser)
		{
			return Convert.ToInt64(ExecuteScalar("SELECT COALESCE(SUM(mailbox_size), 0) FROM #__awm_accounts WHERE id_user = @id_user OR @id_user = -1", "@id_user", idUser));
		}

		public int SelectUsersCount(bool notDeletedOnly)
		{
			return Convert.ToInt32(ExecuteScalar("SELECT COUNT(*) FROM #__a_users WHERE deleted = 0 OR @all = 1", "@all", notDeletedOnly ? 0 : 1));
		}

		public User InsertUser(bool deleted)
		{
			User user = new User();
			user.Deleted = deleted;
			user.ID = Convert.ToInt32(ExecuteScalar("INSERT INTO #__a_users (deleted) VALUES (@deleted); SELECT LAST_INSERT_ID()", "@deleted", deleted));
			ExecuteNonQuery("INSERT INTO #__awm_settings (id_user, def_timezone) VALUES (@id_user, @def_timezone)",
				"@id_user", user.ID, "@def_timezone", _settings.Common.DefaultTimeZone);
			user.Settings.DefaultTimeZone = _settings.Common.DefaultTimeZone;
			return user;
		}

		public int DeleteUser(int idUser)
		{
			ExecuteNonQuery("DELETE FROM #__awm_settings WHERE id_user = @id_user", "@id_user", idUser);
			return ExecuteNonQuery("DELETE FROM #__a_users WHERE id_user = @id_user", "@id_user", idUser);
		}

		public void UpdateUserSettings(User user)
		{
			ExecuteNonQuery("UPDATE #__awm_settings SET mailbox_limit = @mailbox_limit, layout = @layout WHERE id_user = @id_user",
				"@mailbox_limit", user.Settings.MailboxLimit, "@layout", (int)user.Settings.Layout, "@id_user", user.ID);
		}

		public int InsertAccount(int idUser, bool defAcct, bool deleted, string email, IncomingMailProtocol protocol, string incHost,
			string incLogin, string incPassword, int incPort, string outHost, string outLogin, string outPassword, int outPort,
			bool outAuth, string friendlyName, bool useFriendlyName, DefaultOrder defOrder, bool getMailAtLogin, MailMode mailMode,
			short mailsOnServerDays, string signature, SignatureType signatureType, SignatureOptions signatureOptions, string delimiter,
			int mailboxSize, int idDomain, bool mailingList, int imapQuota, string nameSpace)
		{
			return Convert.ToInt32(ExecuteScalar(@"INSERT INTO #__awm_accounts (id_user, def_acct, deleted, email, mail_protocol, mail_inc_host,
				mail_inc_login, mail_inc_pass, mail_inc_port, mail_out_host, mail_out_login, mail_out_pass, mail_out_port, mail_out_auth,
				friendly_nm, use_friendly_nm, def_order, getmail_at_login, mail_mode, mails_on_server_days, signature, signature_type,
				signature_opt, `delimiter`, mailbox_size, id_domain, mailing_list, imap_quota, namespace)
				VALUES (@id_user, @def_acct, @deleted, @email, @mail_protocol, @mail_inc_host, @mail_inc_login, @mail_inc_pass, @mail_inc_port,
				@mail_out_host, @mail_out_login, @mail_out_pass, @mail_out_port, @mail_out_auth, @friendly_nm, @use_friendly_nm, @def_order,
				@getmail_at_login, @mail_mode, @mails_on_server_days, @signature, @signature_type, @signature_opt, @delimiter, @mailbox_size,
				@id_domain, @mailing_list, @imap_quota, @namespace); SELECT LAST_INSERT_ID()",
				"@id_user", idUser, "@def_acct", defAcct, "@deleted", deleted, "@email", email, "@mail_protocol", (int)protocol,
				"@mail_inc_host", incHost, "@mail_inc_login", incLogin, "@mail_inc_pass", incPassword, "@mail_inc_port", incPort,
				"@mail_out_host", outHost, "@mail_out_login", outLogin, "@mail_out_pass", outPassword, "@mail_out_port", outPort,
				"@mail_out_auth", outAuth, "@friendly_nm", friendlyName, "@use_friendly_nm", useFriendlyName, "@def_order", (int)defOrder,
				"@getmail_at_login", getMailAtLogin, "@mail_mode", (int)mailMode, "@mails_on_server_days", mailsOnServerDays,
				"@signature", signature, "@signature_type", (int)signatureType, "@signature_opt", (int)signatureOptions,
				"@delimiter", delimiter, "@mailbox_size", mailboxSize, "@id_domain", idDomain, "@mailing_list", mailingList,
				"@imap_quota", imapQuota, "@namespace", nameSpace));
		}

		public void UpdateAccount(Account acct)
		{
			ExecuteNonQuery(@"UPDATE #__awm_accounts SET def_acct = @def_acct, deleted = @deleted, email = @email, mail_protocol = @mail_protocol,
				mail_inc_host = @mail_inc_host, mail_inc_port = @mail_inc_port, mail_inc_login = @mail_inc_login, mail_inc_pass = @mail_inc_pass,
				mail_out_host = @mail_out_host, mail_out_port = @mail_out_port, mail_out_login = @mail_out_login, mail_out_pass = @mail_out_pass,
				mail_out_auth = @mail_out_auth, friendly_nm = @friendly_nm, use_friendly_nm = @use_friendly_nm, getmail_at_login = @getmail_at_login,
				mail_mode = @mail_mode, id_domain = @id_domain, mailing_list = @mailing_list WHERE id_acct = @id_acct",
				"@def_acct", acct.DefaultAccount, "@deleted", acct.Deleted, "@email", acct.Email, "@mail_protocol", (int)acct.MailIncomingProtocol,
				"@mail_inc_host", acct.MailIncomingHost, "@mail_inc_port", acct.MailIncomingPort, "@mail_inc_login", acct.MailIncomingLogin,
				"@mail_inc_pass", acct.MailIncomingPassword, "@mail_out_host", acct.MailOutgoingHost, "@mail_out_port", acct.MailOutgoingPort,
				"@mail_out_login", acct.MailOutgoingLogin, "@mail_out_pass", acct.MailOutgoingPassword, "@mail_out_auth", acct.MailOutgoingAuthentication,
				"@friendly_nm", acct.FriendlyName, "@use_friendly_nm", acct.UseFriendlyName, "@getmail_at_login", acct.GetMailAtLogin,
				"@mail_mode", (int)acct.MailMode, "@id_domain", acct.IDDomain, "@mailing_list", acct.MailingList, "@id_acct", acct.ID);
		}

		/// <summary>Deletes the account with its folders and messages.</summary>
		public void DeleteAccount(int idAcct)
		{
			ExecuteNonQuery(@"DELETE b FROM #__awm_messages_body b INNER JOIN #__awm_messages m ON m.id_msg = b.id_msg WHERE m.id_acct = @id_acct;
				DELETE FROM #__awm_messages WHERE id_acct = @id_acct; DELETE FROM #__awm_folders WHERE id_acct = @id_acct;
				DELETE FROM #__awm_accounts WHERE id_acct = @id_acct", "@id_acct", idAcct);
		}

		public int UpdateAccountsDomain(string domainName, int oldIdDomain, int newIdDomain, int idUser)
		{
			return ExecuteNonQuery(@"UPDATE #__awm_accounts SET id_domain = @new_id_domain WHERE id_domain = @old_id_domain
				AND email LIKE @email AND (@id_user = -1 OR id_user = @id_user)", "@new_id_domain", newIdDomain, "@old_id_domain", oldIdDomain,
				"@email", "%@" + domainName.Replace("\\", "\\\\").Replace("%", "\\%").Replace("_", "\\_"), "@id_user", idUser);
		}

		public Domain SelectDomainByName(string name)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_domains WHERE name = @name", "@name", name);
			return table.Rows.Count > 0 ? Domain.Parse(table.Rows[0]) : null;
		}

		/// <summary>The domains (by name) whose incoming mail protocol is one of protocols (null: all).</summary>
		public DomainCollection SelectDomains(short[] protocols)
		{
			string filter = protocols == null ? string.Empty : " WHERE FIND_IN_SET(settings_mail_protocol, @protocols)";
			return ParseDomains(ExecuteQuery("SELECT * FROM #__awm_domains" + filter + " ORDER BY name",
				"@protocols", protocols == null ? string.Empty : string.Join(",", protocols)));
		}

		private static DomainCollection ParseDomains(DataTable table)
		{
			DomainCollection domains = new DomainCollection();
			foreach (DataRow row in table.Rows) domains.Add(Domain.Parse(row));
			return domains;
		}

		public Subadmin SelectSubadmin(int id)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_subadmins WHERE id_admin = @id_admin", "@id_admin", id);
			return table.Rows.Count > 0 ? Subadmin.Parse(table.Rows[0]) : null;
		}

		public SubadminCollection SelectSubadmins(int page, int pageSize, string orderBy, bool asc, string condition)
		{
			string order = orderBy == "description" ? "description" : "login";
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_subadmins WHERE login LIKE @condition OR description LIKE @condition ORDER BY " +
				order + (asc ? " ASC" : " DESC") + ", id_admin LIMIT @offset, @count",
				"@condition", Like(condition), "@offset", Math.Max(page - 1, 0) * pageSize, "@count", pageSize);
			SubadminCollection subadmins = new SubadminCollection();
			foreach (DataRow row in table.Rows) subadmins.Add(Subadmin.Parse(row));
			return subadmins;
		}

		public int SelectSubadminsCount(string condition)
		{
			return Convert.ToInt32(ExecuteScalar("SELECT COUNT(*) FROM #__awm_subadmins WHERE login LIKE @condition OR description LIKE @condition",
				"@condition", Like(condition)));
		}

		public int InsertSubadmin(string login, string password, string description)
		{
			return Convert.ToInt32(ExecuteScalar("INSERT INTO #__awm_subadmins (login, password, description) VALUES (@login, @password, @description); SELECT LAST_INSERT_ID()",
				"@login", login, "@password", password, "@description", description));
		}

		public void UpdateSubadmin(int id, string login, string password, string description)
		{
			ExecuteNonQuery("UPDATE #__awm_subadmins SET login = @login, password = @password, description = @description WHERE id_admin = @id_admin",
				"@login", login, "@password", password, "@description", description, "@id_admin", id);
		}

		public void DeleteSubadmin(int id)
		{
			ExecuteNonQuery("DELETE FROM #__awm_subadmins WHERE id_admin = @id_admin", "@id_admin", id);
		}

		/// <summary>Sets the subadmin's domains to those of the ids (null: none).</summary>
		public void SaveSubadmin(int id, List<string> domainIds)
		{
			ExecuteNonQuery("DELETE FROM #__awm_subadmin_domains WHERE id_admin = @id_admin", "@id_admin", id);
			foreach (string idDomain in domainIds ?? new List<string>())
			{
				ExecuteNonQuery("INSERT INTO #__awm_subadmin_domains (id_admin, id_domain) VALUES (@id_admin, @id_domain)",
					"@id_admin", id, "@id_domain", int.Parse(idDomain));
			}
		}

		public List<int> SelectSubadminDomainIds(int id)
		{
			List<int> ids = new List<int>();
			foreach (DataRow row in ExecuteQuery("SELECT id_domain FROM #__awm_subadmin_domains WHERE id_admin = @id_admin", "@id_admin", id).Rows)
			{
				ids.Add(Convert.ToInt32(row["id_domain"]));
			}
			return ids;
		}

		public DomainCollection SelectSubadminDomains(int id)
		{
			return ParseDomains(ExecuteQuery(@"SELECT d.* FROM #__awm_domains d INNER JOIN #__awm_subadmin_domains sd ON sd.id_domain = d.id_domain
				WHERE sd.id_admin = @id_admin ORDER BY d.name", "@id_admin", id));
		}
	}
}
