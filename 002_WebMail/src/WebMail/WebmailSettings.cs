/*
 * The site's settings as one flat list of values, over the same settings.xml as the sectioned
 * Settings: each property is the element of its name in whichever section holds it (a value no
 * section holds yet is written to the Webmail section). Saving writes only these values.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml;

namespace WebMail
{
	public class WebmailSettings
	{
		// values found by name in settings.xml
		public string SiteName { get; set; } = "WebMail";
		public SupportedDatabase DbType { get; set; } = SupportedDatabase.MySql;
		public string DbHost { get; set; } = string.Empty;
		public string DbName { get; set; } = string.Empty;
		public string DbLogin { get; set; } = string.Empty;
		public string DbPassword { get; set; } = string.Empty;
		public string DbPrefix { get; set; } = string.Empty;
		public string DefaultLanguage { get; set; } = "English";
		public string DefaultSkin { get; set; } = "AllaVo";
		public short DefaultTimeZone { get; set; }
		public bool EnableLogging { get; set; }
		public string IncomingMailServer { get; set; } = string.Empty;
		public int IncomingMailPort { get; set; }
		public string OutgoingMailServer { get; set; } = string.Empty;
		public int OutgoingMailPort { get; set; }
		public bool ReqSmtpAuth { get; set; }
		public short MailsPerPage { get; set; } = 20;
		// a new user's calendar settings (acal_users_data)
		public byte DefaultTimeFormat { get; set; } = 1;
		public byte DefaultDateFormat { get; set; } = 1;
		public byte ShowWeekends { get; set; } = 1;
		public byte WorkdayStarts { get; set; } = 9;
		public byte WorkdayEnds { get; set; } = 18;
		public byte ShowWorkDay { get; set; } = 1;
		public byte WeekStartsOn { get; set; }
		public byte DefaultTab { get; set; } = 2;
		public string DefaultCountry { get; set; } = string.Empty;
		public byte AllTimeZones { get; set; }
		public string LicenseKey { get; set; } = string.Empty;
		public string DbDsn { get; set; } = string.Empty;
		public string DbPathToMdb { get; set; } = string.Empty;
		public string DbCustomConnectionString { get; set; } = string.Empty;
		public bool UseCustomConnectionString { get; set; }
		public bool UseDSN { get; set; }
		public IncomingMailProtocol IncomingMailProtocol { get; set; } = IncomingMailProtocol.Imap4;
		public bool AllowDirectMode { get; set; }
		public bool DirectModeIsDefault { get; set; }
		public long AttachmentSizeLimit { get; set; }
		public bool EnableAttachmentSizeLimit { get; set; }
		public long MailboxSizeLimit { get; set; }
		public bool EnableMailboxSizeLimit { get; set; }
		public bool TakeImapQuota { get; set; }
		public bool AllowUsersChangeEmailSettings { get; set; }
		public bool AllowNewUsersRegister { get; set; }
		public bool AllowUsersAddNewAccounts { get; set; }
		public bool AllowUsersChangeAccountsDef { get; set; }
		public int DefaultUserCharset { get; set; } = 65001;
		public bool AllowUsersChangeCharset { get; set; }
		public bool AllowUsersChangeTimeZone { get; set; }
		public bool AllowUsersChangeSkin { get; set; }
		public bool AllowUsersChangeLanguage { get; set; }
		public bool ShowTextLabels { get; set; }
		public bool AllowAjax { get; set; }
		public bool AllowDhtmlEditor { get; set; }
		public bool AllowContacts { get; set; }
		public bool AllowCalendar { get; set; }
		public ViewMode ViewMode { get; set; }
		public LoginMode HideLoginMode { get; set; }
		public string DefaultDomainOptional { get; set; } = string.Empty;
		public bool AllowAdvancedLogin { get; set; }
		public bool AutomaticCorrectLoginSettings { get; set; }
		public bool AllowLanguageOnLogin { get; set; }
		public GlobalAddressBookEnum GlobalAddressBook { get; set; }

		public WebmailSettings CreateInstance()
		{
			return CreateInstance(Utils.GetDataFolderPath());
		}

		public WebmailSettings CreateInstance(string dataFolder)
		{
			WebmailSettings settings = new WebmailSettings();
			XmlDocument doc = Settings.LoadDocument(dataFolder);
			foreach (PropertyInfo prop in typeof(WebmailSettings).GetProperties())
			{
				XmlNode node = doc.SelectSingleNode("/Settings/*/" + prop.Name);
				if (node != null) prop.SetValue(settings, Settings.FromText(node.InnerText, prop.PropertyType), null);
			}
			return settings;
		}

		public void SaveWebmailSettings(string dataFolder)
		{
			XmlDocument doc = Settings.LoadDocument(dataFolder);
			foreach (PropertyInfo prop in typeof(WebmailSettings).GetProperties())
			{
				XmlNode node = doc.SelectSingleNode("/Settings/*/" + prop.Name);
				Settings.SetValue(doc, node != null ? node.ParentNode.Name : "Webmail", prop.Name, prop.GetValue(this, null));
			}
			doc.Save(Path.Combine(dataFolder, Settings.FileName));
		}
	}

	public class WebMailSettingsCreator
	{
		public WebmailSettings CreateWebMailSettings()
		{
			return new WebmailSettings().CreateInstance();
		}

		public WebmailSettings CreateWebMailSettings(string dataFolder)
		{
			return new WebmailSettings().CreateInstance(dataFolder);
		}
	}
}
