/*
 * The site's settings in sections (Common, Webmail, Contacts, Calendar), read from and written to
 * settings.xml in the data folder: <Settings><Common><SiteName>...</SiteName>...</Common>...</Settings>.
 * Each element is named after its property. The flat WebmailSettings reads and writes the same file,
 * finding each of its values by element name in whichever section holds it; saving only touches the
 * elements a class knows, so the two never drop each other's values.
 */
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Xml;

namespace WebMail
{
	public class Settings
	{
		public const string FileName = "settings.xml";

		private static string _dataFolder;

		/// <summary>
		/// The data folder of a program that runs outside the web site (the reminder sender sets it).
		/// </summary>
		public static string DataFolder
		{
			get { return _dataFolder; }
			set { _dataFolder = value; }
		}

		public CommonSettings Common { get; set; } = new CommonSettings();
		public WebmailSection Webmail { get; set; } = new WebmailSection();
		public ContactsSection Contacts { get; set; } = new ContactsSection();
		public CalendarSection Calendar { get; set; } = new CalendarSection();

		public Settings CreateInstance(string dataFolder)
		{
			Settings settings = new Settings();
			XmlDocument doc = LoadDocument(dataFolder);
			foreach (PropertyInfo section in typeof(Settings).GetProperties(BindingFlags.Public | BindingFlags.Instance))
			{
				object values = section.GetValue(settings, null);
				foreach (PropertyInfo prop in values.GetType().GetProperties())
				{
					XmlNode node = doc.SelectSingleNode("/Settings/" + section.Name + "/" + prop.Name);
					if (node != null) prop.SetValue(values, FromText(node.InnerText, prop.PropertyType), null);
				}
			}
			return settings;
		}

		public void Save()
		{
			Save(Utils.GetDataFolderPath());
		}

		public void Save(string dataFolder)
		{
			XmlDocument doc = LoadDocument(dataFolder);
			foreach (PropertyInfo section in typeof(Settings).GetProperties(BindingFlags.Public | BindingFlags.Instance))
			{
				object values = section.GetValue(this, null);
				foreach (PropertyInfo prop in values.GetType().GetProperties())
				{
					// a value that the file holds already keeps the form it has there (the flat view's)
					XmlNode node = doc.SelectSingleNode("/Settings/" + section.Name + "/" + prop.Name);
					if (node != null && Equals(FromText(node.InnerText, prop.PropertyType), prop.GetValue(values, null))) continue;
					SetValue(doc, section.Name, prop.Name, prop.GetValue(values, null));
				}
			}
			doc.Save(Path.Combine(dataFolder, FileName));
		}

		internal static XmlDocument LoadDocument(string dataFolder)
		{
			XmlDocument doc = new XmlDocument();
			string path = Path.Combine(dataFolder, FileName);
			if (File.Exists(path)) doc.Load(path);
			else doc.AppendChild(doc.CreateElement("Settings"));
			return doc;
		}

		internal static void SetValue(XmlDocument doc, string section, string name, object value)
		{
			XmlNode sectionNode = doc.DocumentElement.SelectSingleNode(section);
			if (sectionNode == null) sectionNode = doc.DocumentElement.AppendChild(doc.CreateElement(section));
			XmlNode node = sectionNode.SelectSingleNode(name);
			if (node == null) node = sectionNode.AppendChild(doc.CreateElement(name));
			node.InnerText = Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		internal static object FromText(string text, Type type)
		{
			bool flag;
			// a flag of the flat view (ReqSmtpAuth) stands for the enum's 0 or 1
			if (type.IsEnum) return bool.TryParse(text, out flag) ? Enum.ToObject(type, flag ? 1 : 0) : Enum.Parse(type, text, true);
			if (type == typeof(bool)) return text == "1" || string.Equals(text, "true", StringComparison.OrdinalIgnoreCase);
			return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
		}

		public class CommonSettings
		{
			public string SiteName { get; set; } = "WebMail";
			public SupportedDatabase DbType { get; set; } = SupportedDatabase.MySql;
			public string DbHost { get; set; } = "127.0.0.1";
			public string DbName { get; set; } = string.Empty;
			public string DbLogin { get; set; } = string.Empty;
			public string DbPassword { get; set; } = string.Empty;
			public string DbPrefix { get; set; } = string.Empty;
			public short DefaultTimeZone { get; set; }
			public string DefaultLanguage { get; set; } = "English";
			public bool EnableLogging { get; set; }
			/// <summary>The mail server's configuration folder (relative: in the data folder).</summary>
			public string XMailConfigFolder { get; set; } = "xmail";
			public string LicenseKey { get; set; } = string.Empty;
			/// <summary>The super admin's login, which no subadmin may take.</summary>
			public string AdminLogin { get; set; } = string.Empty;
			public bool AllowRegistration { get; set; }
			public bool AllowPasswordReset { get; set; }
		}

		public class WebmailSection
		{
			public string IncomingMailServer { get; set; } = "127.0.0.1";
			public int IncomingMailPort { get; set; } = 143;
			public string OutgoingMailServer { get; set; } = "127.0.0.1";
			public int OutgoingMailPort { get; set; } = 25;
			public SMTPAuthType ReqSmtpAuth { get; set; }
			public IncomingMailProtocol IncomingMailProtocol { get; set; } = IncomingMailProtocol.Imap4;
			public bool IncomingMailUseSSL { get; set; }
			public string OutgoingMailLogin { get; set; } = string.Empty;
			public string OutgoingMailPassword { get; set; } = string.Empty;
			public bool OutgoingMailUseSSL { get; set; }
			public int OutgoingSendingMethod { get; set; }
			public short MailsPerPage { get; set; } = 20;
			public string DefaultSkin { get; set; } = "AllaVo";
			public Layout Layout { get; set; }
			public long UserQuota { get; set; }
			public long MailboxSizeLimit { get; set; }
			public bool AllowWebMail { get; set; } = true;
			public bool AllowUsersChangeInterfaceSettings { get; set; }
			public bool AllowUsersChangeAccountSettings { get; set; }
			public bool AllowUsersAddNewAccounts { get; set; }
			public SaveMail Savemail { get; set; }
			public short AutoCheckMailInterval { get; set; }
		}

		public class ContactsSection
		{
			public bool AllowContacts { get; set; }
			public short ContactsPerPage { get; set; } = 20;
			public GlobalAddressBookEnum GlobalABVisibility { get; set; }
		}

		/// <summary>The calendar's defaults (a new user's, as the flat view's values of these names).</summary>
		public class CalendarSection
		{
			public bool AllowCalendar { get; set; }
			public byte WeekStartsOn { get; set; }
			public byte ShowWeekends { get; set; } = 1;
			public byte WorkdayStarts { get; set; } = 9;
			public byte WorkdayEnds { get; set; } = 18;
			public byte ShowWorkDay { get; set; } = 1;
			public byte DefaultTab { get; set; } = 2;
			/// <summary>Whether the users' calendars may be synchronised with Outlook.</summary>
			public bool EnableOutlookSync { get; set; }
		}
	}
}
