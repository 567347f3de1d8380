using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Reflection;

namespace WebMail
{
	/// <summary>
	/// A mail domain's own web mail settings (a row of awm_domains). Each property is the column of
	/// its name in lower case, except those of Columns (null: another name of a property, no column of its own); the
	/// read-only ones name others.
	/// </summary>
	public class Domain
	{
		private static readonly Dictionary<string, string> Columns = new Dictionary<string, string>
		{
			{ "ID", "id_domain" }, { "Direct_mode_id_def", "direct_mode_is_def" },
			{ "ViewMode", "view_mode" }, { "SaveMail", "save_mail" },
			{ "MailOutgoingAuthentication", "settings_mail_out_auth" }, { "OverrideSettings", "override_settings" },
			{ "MailIncomingUseSSL", "mail_in_ssl" }, { "MailOutgoingLogin", "mail_out_login" }, { "MailOutgoingPassword", "mail_out_pass" },
			{ "MailOutgoingUseSSL", "mail_out_ssl" }, { "MailOutgoingSendingMethod", "mail_out_method" }, { "UserQuota", "user_quota" },
			{ "AllowWebMail", "allow_webmail" }, { "AutoCheckMailInterval", "check_interval" }, { "AllowRegistration", "allow_registration" },
			{ "AllowPasswordReset", "allow_pass_reset" }, { "AllowChangeInterfaceSettings", "allow_change_interface_settings" },
			{ "AllowChangeAccountSettings", "allow_change_account_settings" }, { "ContactsPerPage", "contacts_per_page" },
			{ "GlobalAddrBook", "global_addr_book" }, { "CalWeekStartsOn", "cal_week_starts_on" }, { "CalShowWeekends", "cal_show_weekends" },
			{ "CalWorkdayStarts", "cal_workday_starts" }, { "CalWorkdayEnds", "cal_workday_ends" }, { "CalShowWorkday", "cal_show_workday" },
			{ "CalDefaultTab", "cal_default_tab" },
			// other names of the properties above: no column of their own
			{ "Settings_mail_out_auth", null }, { "MailIncomingProtocol", null }, { "MailIncomingHost", null }, { "MailIncomingPort", null },
			{ "MailOutgoingHost", null }, { "MailOutgoingPort", null }, { "SiteName", null }, { "DefUserTimezone", null }, { "MsgsPerPage", null },
			{ "AllowContacts", null }, { "AllowCalendar", null }, { "AllowUsersAddAccounts", null }
		};

		public Domain()
		{
		}

		/// <summary>A domain with its mail servers and the other values at their defaults.</summary>
		public Domain(int id, string name, IncomingMailProtocol mailIncomingProtocol, string mailIncomingHost, int mailIncomingPort,
			bool mailIncomingUseSSL, string mailOutgoingHost, int mailOutgoingPort, bool mailOutgoingUseSSL, SMTPAuthType mailOutgoingAuthentication)
		{
			ID = id;
			Name = name;
			MailIncomingProtocol = mailIncomingProtocol;
			MailIncomingHost = mailIncomingHost;
			MailIncomingPort = mailIncomingPort;
			MailIncomingUseSSL = mailIncomingUseSSL;
			MailOutgoingHost = mailOutgoingHost;
			MailOutgoingPort = mailOutgoingPort;
			MailOutgoingUseSSL = mailOutgoingUseSSL;
			MailOutgoingAuthentication = mailOutgoingAuthentication;
		}

		public int ID { get; set; }
		public string Name { get; set; } = string.Empty;
		public string Url { get; set; } = string.Empty;
		public string Site_name { get; set; } = string.Empty;
		public string Settings_mail_inc_host { get; set; } = string.Empty;
		public int Settings_mail_inc_port { get; set; }
		public IncomingMailProtocol Settings_mail_protocol { get; set; }
		public string Settings_mail_out_host { get; set; } = string.Empty;
		public int Settings_mail_out_port { get; set; }
		public SMTPAuthType MailOutgoingAuthentication { get; set; }
		/// <summary>Whether the outgoing server is logged in to (as the user, unless it has a login of its own).</summary>
		public bool Settings_mail_out_auth
		{
			get { return MailOutgoingAuthentication != SMTPAuthType.NoAuth; }
			set { if (value != Settings_mail_out_auth) MailOutgoingAuthentication = value ? SMTPAuthType.AuthCurrentUser : SMTPAuthType.NoAuth; }
		}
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
		/// <summary>Whether the domain has settings of its own rather than the site's.</summary>
		public bool OverrideSettings { get; set; }
		/// <summary>Whether the domain is one of the mail server's own.</summary>
		public bool Internal { get; set; }
		public bool MailIncomingUseSSL { get; set; }
		public string MailOutgoingLogin { get; set; } = string.Empty;
		public string MailOutgoingPassword { get; set; } = string.Empty;
		public bool MailOutgoingUseSSL { get; set; }
		public int MailOutgoingSendingMethod { get; set; }
		public long UserQuota { get; set; }
		public bool AllowWebMail { get; set; } = true;
		public Layout Layout { get; set; }
		public short AutoCheckMailInterval { get; set; }
		public bool AllowRegistration { get; set; }
		public bool AllowPasswordReset { get; set; }
		public bool AllowChangeInterfaceSettings { get; set; }
		public bool AllowChangeAccountSettings { get; set; }
		public short ContactsPerPage { get; set; } = 20;
		public GlobalAddressBookEnum GlobalAddrBook { get; set; }
		public byte CalWeekStartsOn { get; set; }
		public byte CalShowWeekends { get; set; } = 1;
		public byte CalWorkdayStarts { get; set; } = 9;
		public byte CalWorkdayEnds { get; set; } = 18;
		public byte CalShowWorkday { get; set; } = 1;
		public byte CalDefaultTab { get; set; } = 2;

		public IncomingMailProtocol MailIncomingProtocol
		{
			get { return Settings_mail_protocol; }
			set { Settings_mail_protocol = value; }
		}

		public string MailIncomingHost
		{
			get { return Settings_mail_inc_host; }
			set { Settings_mail_inc_host = value; }
		}

		public int MailIncomingPort
		{
			get { return Settings_mail_inc_port; }
			set { Settings_mail_inc_port = value; }
		}

		public string MailOutgoingHost
		{
			get { return Settings_mail_out_host; }
			set { Settings_mail_out_host = value; }
		}

		public int MailOutgoingPort
		{
			get { return Settings_mail_out_port; }
			set { Settings_mail_out_port = value; }
		}

		public string SiteName
		{
			get { return Site_name; }
			set { Site_name = value; }
		}

		public short DefUserTimezone
		{
			get { return Def_user_timezone; }
			set { Def_user_timezone = value; }
		}

		public short MsgsPerPage
		{
			get { return Msgs_per_page; }
			set { Msgs_per_page = value; }
		}

		public bool AllowContacts
		{
			get { return Allow_contacts; }
			set { Allow_contacts = value; }
		}

		public bool AllowCalendar
		{
			get { return Allow_calendar; }
			set { Allow_calendar = value; }
		}

		public bool AllowUsersAddAccounts
		{
			get { return Allow_users_add_accounts; }
			set { Allow_users_add_accounts = value; }
		}

		/// <summary>A domain of no row of awm_domains (id 0) stands for the site's own settings.</summary>
		public bool IsDefault
		{
			get { return ID == 0; }
		}

		/// <summary>The domain of that id, or null.</summary>
		public static Domain GetDomain(int id)
		{
			return DbManager.Use(dbm => dbm.SelectDomainData(id));
		}

		/// <summary>The domain of that name, or null.</summary>
		public static Domain LoadFromDb(string name)
		{
			return DbManager.Use(dbm => dbm.SelectDomainByName(name));
		}

		public static DomainCollection GetDomains()
		{
			return GetDomains(null);
		}

		/// <summary>The domains (by name) whose incoming mail protocol is one of protocols (null: all).</summary>
		public static DomainCollection GetDomains(short[] protocols)
		{
			return DbManager.Use(dbm => dbm.SelectDomains(protocols));
		}

		/// <summary>The domain of that url (awm_domains.url), or null.</summary>
		public static Domain GetDomainByUrl(string url)
		{
			foreach (Domain domain in GetDomains())
			{
				if (domain.Url.Length > 0 && string.Equals(domain.Url, url, StringComparison.OrdinalIgnoreCase)) return domain;
			}
			return null;
		}

		/// <summary>Saves the domain; a new one (id 0) gets its row and id.</summary>
		public Domain Save()
		{
			DbManager.Use(dbm =>
			{
				if (ID == 0) ID = dbm.InsertDomain(Name);
				dbm.UpdateDomainData(this);
			});
			return this;
		}

		/// <summary>The columns and their values.</summary>
		internal List<KeyValuePair<string, object>> GetValues()
		{
			List<KeyValuePair<string, object>> values = new List<KeyValuePair<string, object>>();
			foreach (PropertyInfo prop in typeof(Domain).GetProperties())
			{
				if (!prop.CanWrite || Column(prop) == null) continue;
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
				if (!prop.CanWrite || Column(prop) == null) continue;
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
