using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Reflection;

namespace WebMail
{
	/// <summary>
	/// A mail domain's own web mail settings (a row of awm_domains). Each property is the column of
	/// its name in lower case, except those of Columns; the read-only ones name others.
	/// </summary>
	public class Domain
	{
		private static readonly Dictionary<string, string> Columns = new Dictionary<string, string>
		{
			{ "ID", "id_domain" }, { "Direct_mode_id_def", "direct_mode_is_def" },
			{ "ViewMode", "view_mode" }, { "SaveMail", "save_mail" }
		};

		public int ID { get; set; }
		public string Name { get; set; } = string.Empty;
		public string Url { get; set; } = string.Empty;
		public string Site_name { get; set; } = string.Empty;
		public string Settings_mail_inc_host { get; set; } = string.Empty;
		public int Settings_mail_inc_port { get; set; }
		public IncomingMailProtocol Settings_mail_protocol { get; set; }
		public string Settings_mail_out_host { get; set; } = string.Empty;
		public int Settings_mail_out_port { get; set; }
		public bool Settings_mail_out_auth { get; set; }
		public bool Allow_direct_mode { get; set; }
		public bool Direct_mode_id_def { get; set; }
		public long Attachment_size_limit { get; set; }
		public bool Allow_attachment_limit { get; set; }
		public long Mailbox_size_limit { get; set; }
		public bool Allow_mailbox_limit { get; set; }
		public bool Allow_new_users_change_settings { get; set; }
		public bool Allow_auto_reg_on_login { get; set; }
		public bool Allow_users_add_accounts { get; set; }
		public bool Allow_users_change_account_def { get; set; }
		public int Def_user_charset { get; set; }
		public bool Allow_users_change_charset { get; set; }
		public short Def_user_timezone { get; set; }
		public bool Allow_users_change_timezone { get; set; }
		public bool Take_quota { get; set; }
		public short Msgs_per_page { get; set; }
		public string Skin { get; set; } = string.Empty;
		public string Lang { get; set; } = string.Empty;
		public bool Allow_users_change_skin { get; set; }
		public bool Allow_users_change_lang { get; set; }
		public bool Show_text_labels { get; set; }
		public bool Allow_ajax { get; set; }
		public bool Allow_editor { get; set; }
		public bool Allow_contacts { get; set; }
		public bool Allow_calendar { get; set; }
		public ViewMode ViewMode { get; set; }
		public SaveMail SaveMail { get; set; }
		public LoginMode Hide_login_mode { get; set; }
		public string Domain_to_use { get; set; } = string.Empty;
		public bool Allow_advanced_login { get; set; }
		public bool Allow_auto_detect_and_correct { get; set; }
		public bool Allow_choosing_lang { get; set; }

		public IncomingMailProtocol MailIncomingProtocol
		{
			get { return Settings_mail_protocol; }
		}

		public string MailIncomingHost
		{
			get { return Settings_mail_inc_host; }
		}

		public string MailOutgoingHost
		{
			get { return Settings_mail_out_host; }
		}

		/// <summary>The domain of that id, or null.</summary>
		public static Domain GetDomain(int id)
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				return dbm.SelectDomainData(id);
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		/// <summary>The domain of that name, or null.</summary>
		public static Domain LoadFromDb(string name)
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				return dbm.SelectDomainByName(name);
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		public static DomainCollection GetDomains()
		{
			return GetDomains(null);
		}

		/// <summary>The domains (by name) whose incoming mail protocol is one of protocols (null: all).</summary>
		public static DomainCollection GetDomains(short[] protocols)
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				return dbm.SelectDomains(protocols);
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		public void Save()
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				dbm.UpdateDomainData(this);
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		/// <summary>The columns and their values.</summary>
		internal List<KeyValuePair<string, object>> GetValues()
		{
			List<KeyValuePair<string, object>> values = new List<KeyValuePair<string, object>>();
			foreach (PropertyInfo prop in typeof(Domain).GetProperties())
			{
				if (!prop.CanWrite) continue;
				object value = prop.GetValue(this, null);
				if (prop.PropertyType.IsEnum) value = Convert.ToInt32(value);
				values.Add(new KeyValuePair<string, object>(Column(prop), value));
			}
			return values;
		}

		internal static Domain Parse(DataRow row)
		{
			Domain domain = new Domain();
			foreach (PropertyInfo prop in typeof(Domain).GetProperties())
			{
				if (!prop.CanWrite) continue;
				object value = row[Column(prop)];
				if (value == DBNull.Value) continue;
				prop.SetValue(domain, prop.PropertyType.IsEnum
					? Enum.ToObject(prop.PropertyType, Convert.ToInt32(value))
					: Convert.ChangeType(value, prop.PropertyType, CultureInfo.InvariantCulture), null);
			}
			return domain;
		}

		private static string Column(PropertyInfo prop)
		{
			return Columns.ContainsKey(prop.Name) ? Columns[prop.Name] : prop.Name.ToLowerInvariant();
		}
	}

	public class DomainCollection : List<Domain>
	{
	}
}
