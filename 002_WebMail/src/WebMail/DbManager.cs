using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MySql.Data.MySqlClient;

namespace WebMail
{
	/// <summary>
	/// The web mail's tables on the database of the settings (MySQL/MariaDB). Connect before the
	/// Select/Update calls and Disconnect after them; every table name takes the settings' DbPrefix.
	/// </summary>
	public partial class DbManager
	{
		protected readonly string _connectionString;
		protected readonly string _prefix;
		protected readonly Settings _settings;
		protected MySqlConnection _connection;

		public DbManager(Settings settings)
		{
			_settings = settings;
			_connectionString = GetConnectionString(settings);
			_prefix = settings.Common.DbPrefix;
		}

		/// <summary>A manager for Connect(connectionString) alone (the admin panel's connection test).</summary>
		protected DbManager()
		{
		}

		/// <summary>Connects a manager of the site's database, runs query on it and disconnects.</summary>
		internal static T Use<T>(Func<DbManager, T> query)
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				return query(dbm);
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		internal static void Use(Action<DbManager> work)
		{
			Use(dbm => { work(dbm); return 0; });
		}

		public static string GetConnectionString(Settings settings)
		{
			return CreateConnectionString(false, string.Empty, string.Empty, SupportedDatabase.MySql, string.Empty,
				settings.Common.DbLogin, settings.Common.DbPassword, settings.Common.DbName, settings.Common.DbHost);
		}

		public void Connect()
		{
			Connect(_connectionString);
		}

		public virtual void Connect(string connectionString)
		{
			try
			{
				_connection = new MySqlConnection(connectionString);
				_connection.Open();
			}
			catch (Exception ex) when (ex is MySqlException || ex is ArgumentException)
			{
				throw new WebMailDatabaseException(ex.Message, ex);
			}
		}

		/// <summary>
		/// The connection string of the admin panel's database settings: the custom one, an ODBC
		/// data source, or the one of the database type.
		/// </summary>
		public static string CreateConnectionString(bool useCustomConnectionString, string customConnectionString, string dsn,
			SupportedDatabase dbType, string pathToMdb, string login, string password, string dbName, string host)
		{
			if (useCustomConnectionString)
			{
				return customConnectionString;
			}
			if (!string.IsNullOrEmpty(dsn))
			{
				return string.Format("DSN={0};Uid={1};Pwd={2}", dsn, login, password);
			}
			switch (dbType)
			{
				case SupportedDatabase.MsAccess:
					return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + pathToMdb;
				case SupportedDatabase.MsSqlServer:
					return new SqlConnectionStringBuilder { DataSource = host, InitialCatalog = dbName, UserID = login, Password = password }.ConnectionString;
				default:
					return new MySqlConnectionStringBuilder { Server = host, Database = dbName, UserID = login, Password = password,
						SslMode = MySqlSslMode.None, CharacterSet = "utf8mb4" }.ConnectionString;
			}
		}

		public virtual void Disconnect()
		{
			if (_connection != null) _connection.Close();
			_connection = null;
		}

		/// <summary>
		/// Runs sql with its parameters given as name, value, name, value ...
		/// </summary>
		protected DataTable ExecuteQuery(string sql, params object[] pars)
		{
			DataTable table = new DataTable();
			using (MySqlCommand cmd = CreateCommand(sql, pars))
			using (MySqlDataAdapter adapter = new MySqlDataAdapter(cmd))
			{
				Run(() => adapter.Fill(table));
			}
			return table;
		}

		protected int ExecuteNonQuery(string sql, params object[] pars)
		{
			using (MySqlCommand cmd = CreateCommand(sql, pars))
			{
				int result = 0;
				Run(() => { result = cmd.ExecuteNonQuery(); });
				return result;
			}
		}

		protected object ExecuteScalar(string sql, params object[] pars)
		{
			using (MySqlCommand cmd = CreateCommand(sql, pars))
			{
				object result = null;
				Run(() => { result = cmd.ExecuteScalar(); });
				return result;
			}
		}

		private MySqlCommand CreateCommand(string sql, object[] pars)
		{
			MySqlCommand cmd = new MySqlCommand(sql.Replace("#__", _prefix), _connection);
			for (int i = 0; i + 1 < pars.Length; i += 2)
			{
				cmd.Parameters.AddWithValue((string)pars[i], pars[i + 1] ?? DBNull.Value);
			}
			return cmd;
		}

		private static void Run(Action action)
		{
			try
			{
				action();
			}
			catch (MySqlException ex)
			{
				throw new WebMailDatabaseException(ex.Message, ex);
			}
		}

		public Account SelectAccountData(int id_acct)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_accounts WHERE id_acct = @id_acct", "@id_acct", id_acct);
			return table.Rows.Count > 0 ? Account.Parse(table.Rows[0]) : null;
		}

		/// <summary>The first enabled account with this address, null when there is none.</summary>
		public Account SelectAccountByEmail(string email)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_accounts WHERE email = @email AND deleted = 0 ORDER BY def_acct DESC, id_acct LIMIT 1", "@email", email);
			return table.Rows.Count > 0 ? Account.Parse(table.Rows[0]) : null;
		}

		public AccountCollection SelectUserAccounts(int id_user)
		{
			AccountCollection accounts = new AccountCollection();
			foreach (DataRow row in ExecuteQuery("SELECT * FROM #__awm_accounts WHERE id_user = @id_user ORDER BY id_acct", "@id_user", id_user).Rows)
			{
				accounts.Add(Account.Parse(row));
			}
			return accounts;
		}

		/// <summary>The user with the settings of its awm_settings row, or the site's defaults; null when there is no such user.</summary>
		public User SelectUser(int id_user)
		{
			DataTable table = ExecuteQuery("SELECT u.deleted, s.* FROM #__a_users u LEFT JOIN #__awm_settings s ON s.id_user = u.id_user WHERE u.id_user = @id_user",
				"@id_user", id_user);
			if (table.Rows.Count == 0) return null;
			DataRow row = table.Rows[0];
			User user = new User();
			user.ID = id_user;
			user.Deleted = Convert.ToBoolean(row["deleted"]);
			user.Settings.DefaultTimeZone = _settings.Common.DefaultTimeZone;
			if (row["id_setting"] != DBNull.Value)
			{
				user.Settings.MsgsPerPage = Convert.ToInt16(row["msgs_per_page"]);
				user.Settings.DefaultTimeZone = Convert.ToInt16(row["def_timezone"]);
				user.Settings.AllowDhtmlEditor = Convert.ToBoolean(row["allow_dhtml_editor"]);
				user.Settings.DefaultCharsetInc = Convert.ToInt32(row["def_charset_inc"]);
				user.Settings.DefaultCharsetOut = Convert.ToInt32(row["def_charset_out"]);
				user.Settings.DefaultDateFormat = Convert.ToByte(row["def_date_fmt"]);
				user.Settings.DefaultLanguage = row["def_lang"].ToString();
				user.Settings.DefaultSkin = row["def_skin"].ToString();
				user.Settings.ContactsPerPage = Convert.ToInt32(row["contacts_per_page"]);
				user.Settings.ViewMode = Convert.ToByte(row["view_mode"]);
				user.Settings.DefaultTimeFormat = (TimeFormats)Convert.ToInt32(row["def_time_fmt"]);
				user.Settings.AutoCheckmailInterval = Convert.ToInt32(row["auto_checkmail_interval"]);
				user.Settings.Layout = (Layout)Convert.ToInt32(row["layout"]);
			}
			return user;
		}

		public Domain SelectDomainData(int id)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_domains WHERE id_domain = @id_domain", "@id_domain", id);
			return table.Rows.Count > 0 ? Domain.Parse(table.Rows[0]) : null;
		}

		public void UpdateDomainData(Domain domain)
		{
			List<string> sets = new List<string>();
			List<object> pars = new List<object>();
			foreach (KeyValuePair<string, object> value in domain.GetValues())
			{
				if (value.Key != "id_domain") sets.Add(value.Key + " = @" + value.Key);
				pars.Add("@" + value.Key);
				pars.Add(value.Value);
			}
			ExecuteNonQuery("UPDATE #__awm_domains SET " + string.Join(", ", sets) + " WHERE id_domain = @id_domain", pars.ToArray());
		}

		/// <summary>A new row of awm_domains; its id.</summary>
		public int InsertDomain(string name)
		{
			return Convert.ToInt32(ExecuteScalar("INSERT INTO #__awm_domains (name) VALUES (@name); SELECT LAST_INSERT_ID()", "@name", name));
		}

		public Subadmin SelectSubadmin(string login)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_subadmins WHERE login = @login", "@login", login);
			return table.Rows.Count > 0 ? Subadmin.Parse(table.Rows[0]) : null;
		}

		/// <summary>Disables the accounts of the users past the first count users (by id).</summary>
		public void DisableAccountsPastUsers(int count)
		{
			ExecuteNonQuery(@"UPDATE #__awm_accounts a LEFT JOIN (SELECT id_user FROM #__a_users WHERE deleted = 0 ORDER BY id_user LIMIT @count) u
				ON a.id_user = u.id_user SET a.deleted = 1 WHERE u.id_user IS NULL", "@count", count);
		}

		/// <summary>Writes the user's settings into the user's awm_settings row (made when there is none).</summary>
		public void UpdateSettings(int id_user, UserSettings settings)
		{
			ExecuteNonQuery(@"INSERT INTO #__awm_settings (id_user, msgs_per_page, def_timezone, allow_dhtml_editor, def_charset_inc, def_charset_out,
				def_date_fmt, def_lang, def_skin, contacts_per_page, view_mode, def_time_fmt, auto_checkmail_interval, layout) VALUES (@id_user, @msgs_per_page,
				@def_timezone, @allow_dhtml_editor, @def_charset_inc, @def_charset_out, @def_date_fmt, @def_lang, @def_skin, @contacts_per_page,
				@view_mode, @def_time_fmt, @auto_checkmail_interval, @layout) ON DUPLICATE KEY UPDATE msgs_per_page = VALUES(msgs_per_page),
				def_timezone = VALUES(def_timezone), allow_dhtml_editor = VALUES(allow_dhtml_editor), def_charset_inc = VALUES(def_charset_inc),
				def_charset_out = VALUES(def_charset_out), def_date_fmt = VALUES(def_date_fmt), def_lang = VALUES(def_lang), def_skin = VALUES(def_skin),
				contacts_per_page = VALUES(contacts_per_page), view_mode = VALUES(view_mode), def_time_fmt = VALUES(def_time_fmt),
				auto_checkmail_interval = VALUES(auto_checkmail_interval), layout = VALUES(layout)",
				"@id_user", id_user, "@msgs_per_page", settings.MsgsPerPage, "@def_timezone", settings.DefaultTimeZone,
				"@allow_dhtml_editor", settings.AllowDhtmlEditor, "@def_charset_inc", settings.DefaultCharsetInc, "@def_charset_out", settings.DefaultCharsetOut,
				"@def_date_fmt", settings.DefaultDateFormat, "@def_lang", settings.DefaultLanguage, "@def_skin", settings.DefaultSkin,
				"@contacts_per_page", settings.ContactsPerPage, "@view_mode", settings.ViewMode, "@def_time_fmt", (int)settings.DefaultTimeFormat,
				"@auto_checkmail_interval", settings.AutoCheckmailInterval, "@layout", (int)settings.Layout);
		}

		/// <summary>The user's contact, null when there is none.</summary>
		public AddressBookContact SelectAddressBookContact(long id_addr, int id_user)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_addr_book WHERE id_addr = @id_addr AND id_user = @id_user", "@id_addr", id_addr, "@id_user", id_user);
			return table.Rows.Count > 0 ? AddressBookContact.Parse(table.Rows[0]) : null;
		}

		/// <summary>The user's group with its contacts, null when there is none.</summary>
		public AddressBookGroup SelectAddressBookGroup(int id_group, int id_user)
		{
			DataTable table = ExecuteQuery("SELECT * FROM #__awm_addr_groups WHERE id_group = @id_group AND id_user = @id_user", "@id_group", id_group, "@id_user", id_user);
			if (table.Rows.Count == 0) return null;
			AddressBookGroup group = new AddressBookGroup();
			List<AddressBookContact> contacts = new List<AddressBookContact>();
			foreach (DataRow row in ExecuteQuery(@"SELECT b.* FROM #__awm_addr_book b INNER JOIN #__awm_addr_groups_contacts gc ON gc.id_addr = b.id_addr
				WHERE gc.id_group = @id_group ORDER BY b.fullname, b.h_email", "@id_group", id_group).Rows)
			{
				contacts.Add(AddressBookContact.Parse(row));
			}
			group.Contacts = contacts.ToArray();
			return group;
		}

		/// <summary>The user's groups, then contacts, each by name.</summary>
		public AddressBookGroupContact[] SelectAddressBookContactsGroups(int id_user)
		{
			List<AddressBookGroupContact> list = new List<AddressBookGroupContact>();
			foreach (DataRow row in ExecuteQuery(@"SELECT id_group AS id, 1 AS is_group, group_nm AS fullname, '' AS email FROM #__awm_addr_groups WHERE id_user = @id_user
				UNION ALL SELECT id_addr, 0, fullname, h_email FROM #__awm_addr_book WHERE id_user = @id_user ORDER BY is_group DESC, fullname, email", "@id_user", id_user).Rows)
			{
				list.Add(new AddressBookGroupContact { id = row["id"].ToString(), isGroup = Convert.ToInt32(row["is_group"]) == 1,
					fullname = row["fullname"].ToString(), email = row["email"].ToString() });
			}
			return list.ToArray();
		}

		/// <summary>Counts one more use of the user's contacts with this address.</summary>
		public void UpdateContactFrequency(int id_user, string email)
		{
			ExecuteNonQuery("UPDATE #__awm_addr_book SET use_frequency = use_frequency + 1 WHERE id_user = @id_user AND h_email = @email", "@id_user", id_user, "@email", email);
		}
	}

	public class DbManagerCreator
	{
		public DbManager CreateDbManager(string dataFolder)
		{
			return new DbManager(new Settings().CreateInstance(dataFolder));
		}
	}
}
