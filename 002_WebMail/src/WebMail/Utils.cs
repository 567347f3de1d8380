using System;
using System.Configuration;
using System.IO;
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
