using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace WebMail
{
	/// <summary>
	/// The strings of one language, from the file langs/&lt;language&gt;.txt of the data folder:
	/// one "Key=Value" a line. A key that is missing comes back as itself.
	/// </summary>
	public class WebmailResourceManager
	{
		private readonly Dictionary<string, string> _strings = new Dictionary<string, string>();

		public WebmailResourceManager(string langsDir) : this(langsDir, "English") { }

		public WebmailResourceManager(string langsDir, string language)
		{
			string path = Path.Combine(langsDir, language + ".txt");
			if (!File.Exists(path)) path = Path.Combine(langsDir, "English.txt");
			foreach (string line in File.ReadAllLines(path, Encoding.UTF8))
			{
				int eq = line.IndexOf('=');
				if (eq > 0) _strings[line.Substring(0, eq)] = line.Substring(eq + 1);
			}
		}

		public string GetString(string key)
		{
			string value;
			return _strings.TryGetValue(key, out value) ? value : key;
		}
	}

	public class WebmailResourceManagerCreator
	{
		/// <summary>
		/// The strings in the site's default language.
		/// </summary>
		public WebmailResourceManager CreateResourceManager()
		{
			string dataFolder = Utils.GetDataFolderPath();
			return new WebmailResourceManager(Path.Combine(dataFolder, "langs"), new Settings().CreateInstance(dataFolder).Common.DefaultLanguage);
		}
	}
}
