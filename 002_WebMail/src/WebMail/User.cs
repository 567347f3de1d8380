using System.Collections.Generic;

namespace WebMail
{
	/// <summary>
	/// A user of the web mail (a row of a_users) with the settings of awm_settings.
	/// </summary>
	public class User
	{
		public int ID { get; set; }
		public bool Deleted { get; set; }
		public UserSettings Settings { get; set; } = new UserSettings();

		public AccountCollection GetUserAccounts()
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				AccountCollection accounts = dbm.SelectUserAccounts(ID);
				foreach (Account acct in accounts) acct.UserOfAccount = this;
				return accounts;
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		/// <summary>
		/// Applies the licensed number of users: the accounts of the users past the first licensesNum
		/// (by id) are disabled. 0 licences sets no limit.
		/// </summary>
		public static void UpdateUsersByLicences(int licensesNum)
		{
			if (licensesNum <= 0)
			{
				return;
			}
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				dbm.DisableAccountsPastUsers(licensesNum);
			}
			finally
			{
				dbm.Disconnect();
			}
		}
	}

	/// <summary>
	/// The settings of a user (awm_settings); a user without a row has the site's defaults.
	/// </summary>
	public class UserSettings
	{
		public short MsgsPerPage { get; set; } = 20;
		/// <summary>An id of WebMail.Constants.TimeZones.</summary>
		public short DefaultTimeZone { get; set; }
		public bool AllowDhtmlEditor { get; set; } = true;
		/// <summary>Code pages of the charsets of incoming mail and of the mail the user writes.</summary>
		public int DefaultCharsetInc { get; set; } = 65001;
		public int DefaultCharsetOut { get; set; } = 65001;
		public byte DefaultDateFormat { get; set; }
		public string DefaultLanguage { get; set; } = "English";
		public string DefaultSkin { get; set; } = "AllaVo";
		public int ContactsPerPage { get; set; } = 20;
		public byte ViewMode { get; set; }
		/// <summary>The clock of the calendar's times.</summary>
		public TimeFormats DefaultTimeFormat { get; set; }
		public int AutoCheckmailInterval { get; set; }
	}

	/// <summary>awm_settings.def_time_fmt</summary>
	public enum TimeFormats
	{
		F12 = 0,
		F24 = 1
	}

	public class AccountCollection : List<Account>
	{
	}
}
