using System;
using System.Configuration;
using System.IO;
using System.Text;
using System.Web;
using CheckKey;

namespace WebMail
{
	public class Utils
	{
		/// <summary>
		/// The data folder: Settings.DataFolder when a program outside the site set it, else the
		/// web.config value dataFolderPath, taken from the site's root when it is relative.
		/// </summary>
		public static string GetDataFolderPath()
		{
			if (Settings.DataFolder != null) return Settings.DataFolder;
			string path = ConfigurationManager.AppSettings["dataFolderPath"] ?? "App_Data";
			if (!Path.IsPathRooted(path) && HttpRuntime.AppDomainAppPath != null)
			{
				path = Path.Combine(HttpRuntime.AppDomainAppPath, path);
			}
			return path;
		}

		/// <summary>Days left of a valid trial key, else -1.</summary>
		public static int GetTrialDaysLeft(string licenseKey)
		{
			Key key = new Key(licenseKey);
			return key.IsValid && key.IsTrial ? key.DaysLeft : -1;
		}

		/// <summary>The number of users a valid key allows (0: no key, or no limit).</summary>
		public static int GetLicensesNum(string licenseKey)
		{
			Key key = new Key(licenseKey);
			return key.IsValid ? key.LimitsCount : 0;
		}

		public static string GetLogFilePath()
		{
			return Path.Combine(Path.Combine(GetDataFolderPath(), "logs"), "log.txt");
		}

		/// <summary>The web mail's folder, as the admin panel sets it.</summary>
		public static string SettingsPath { get; set; }

		/// <summary>The text of the file ("" when there is none).</summary>
		public static string LoadFromFile(string path, Encoding encoding)
		{
			return File.Exists(path) ? File.ReadAllText(path, encoding) : string.Empty;
		}

		/// <summary>The text of count bytes of the file from offset on.</summary>
		public static string LoadFromFile(string path, Encoding encoding, int offset, int count)
		{
			using (FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
			{
				byte[] bytes = new byte[count];
				stream.Seek(offset, SeekOrigin.Begin);
				int read = stream.Read(bytes, 0, count);
				return encoding.GetString(bytes, 0, read);
			}
		}

		/// <summary>Empties the log file.</summary>
		public static void ClearLog()
		{
			string path = GetLogFilePath();
			if (File.Exists(path)) File.WriteAllText(path, string.Empty);
		}

		/// <summary>
		/// Text as the database returns it; the storage keeps text as it is.
		/// </summary>
		public static string ConvertFromDBString(DbManager dbm, string value)
		{
			return value;
		}

		public static string EncodeHtml(string value)
		{
			return HttpUtility.HtmlEncode(value);
		}
	}
}
