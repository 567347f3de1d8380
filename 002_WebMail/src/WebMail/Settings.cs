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

		public void Save(string dataFolder)
		{
			XmlDocument doc = LoadDocument(dataFolder);
			foreach (PropertyInfo section in typeof(Settings).GetProperties(BindingFlags.Public | BindingFlags.Instance))
			{
				object values = section.GetValue(this, null);
				foreach (PropertyInfo prop in values.GetType().GetProperties())
				{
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
			if (type.IsEnum) return Enum.Parse(type, text, true);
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
		}

		public class WebmailSection
		{
			public string IncomingMailServer { get; set; } = "127.0.0.1";
			public int IncomingMailPort { get; set; } = 143;
			public string OutgoingMailServer { get; set; } = "127.0.0.1";
			public int OutgoingMailPort { get; set; } = 25;
			public bool ReqSmtpAuth { get; set; }
		}
	}
}
