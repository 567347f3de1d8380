/*
 * Helpers of the admin panel: its folders, the licence check, who is logged in, the messages the
 * host page shows and the values kept in the session.
 */
using System;
using System.IO;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using CheckKey;

namespace WebMail
{
	public class AdminPanelUtils
	{
		public const string PageErrorMessageKey = "PageErrorMessage";
		public const string PageReportMessageKey = "PageReportMessage";

		/// <summary>The web mail's folder: the site's root.</summary>
		public static string GetWebMailFolder()
		{
			return HttpRuntime.AppDomainAppPath;
		}

		/// <summary>The web mail's data folder (its settings file, langs, schema, log).</summary>
		public static string GetWebMailDataFolder()
		{
			return Utils.GetDataFolderPath();
		}

		/// <summary>The admin panel's own data folder, inside the web mail's.</summary>
		public static string GetAdminPanelDataFolderPath()
		{
			return Path.Combine(GetWebMailDataFolder(), "adminpanel");
		}

		/// <summary>The languages of the web mail: the files of the data folder's langs folder.</summary>
		public static string[] GetSupportedLangs(string dataFolder)
		{
			return GetNames(Directory.GetFiles(Path.Combine(dataFolder, "langs"), "*.txt"));
		}

		/// <summary>The skins of the web mail: the folders of its skins folder.</summary>
		public static string[] GetSupportedSkins(string webMailFolder)
		{
			string skins = Path.Combine(webMailFolder, "skins");
			return GetNames(Directory.Exists(skins) ? Directory.GetDirectories(skins) : new string[0]);
		}

		private static string[] GetNames(string[] paths)
		{
			string[] names = new string[paths.Length];
			for (int i = 0; i < paths.Length; i++)
			{
				names[i] = Path.GetFileNameWithoutExtension(paths[i]);
			}
			Array.Sort(names, StringComparer.OrdinalIgnoreCase);
			return names;
		}

		public static bool ValidationLicenseKey(string licenseKey)
		{
			return new Key(licenseKey).IsValid;
		}

		public static bool IsSuperAdmin(HttpSessionState session, AdminPanelSettings settings)
		{
			return session["AUTH"] != null && session["AdminID"] == null && (string)session["AUTH"] == settings.User;
		}

		/// <summary>Whether the super admin of the admin panel's saved settings is logged in.</summary>
		public static bool IsSuperAdmin(HttpSessionState session)
		{
			AdminPanelSettings settings = new AdminPanelSettings();
			settings.Load();
			return IsSuperAdmin(session, settings);
		}

		/// <summary>Whether the web mail's database of the settings can be reached.</summary>
		public static bool CheckDB()
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(GetWebMailDataFolder());
			try
			{
				dbm.Connect();
				return true;
			}
			catch (WebMailDatabaseException)
			{
				return false;
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		/// <summary>The form in which admin passwords are stored: the hex MD5 of the password.</summary>
		public static string EncryptPassword(string password)
		{
			return Utils.GetMD5DigestHexString(password);
		}

		public static void SetPageErrorMessage(Page page, string message)
		{
			page.Items[PageErrorMessageKey] = message;
		}

		public static void SetPageReportMessage(Page page, string message)
		{
			page.Items[PageReportMessageKey] = message;
		}

		/// <summary>
		/// Shows the messages a previous request left in the session (before a redirect) on the page.
		/// </summary>
		public static void ShowReportAndReportMessages(Page page)
		{
			object message = LoadState("SessPageErrorMessage", page.Session);
			if (message != null)
			{
				SetPageErrorMessage(page, message.ToString());
				page.Session.Remove("SessPageErrorMessage");
			}
			message = LoadState("SessPageReportMessage", page.Session);
			if (message != null)
			{
				SetPageReportMessage(page, message.ToString());
				page.Session.Remove("SessPageReportMessage");
			}
		}

		/// <summary>Splits "type_name" at its first underscore.</summary>
		public static SelectedValueStruct ParseSelectedValue(string value)
		{
			SelectedValueStruct selected = new SelectedValueStruct();
			value = value ?? string.Empty;
			int split = value.IndexOf('_');
			selected.Type = split < 0 ? string.Empty : value.Substring(0, split);
			selected.Name = value.Substring(split + 1);
			return selected;
		}

		public static void SaveState(string key, object value, HttpSessionState session)
		{
			session[key] = value;
		}

		public static object LoadState(string key, HttpSessionState session)
		{
			return session[key];
		}
	}
}
