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
