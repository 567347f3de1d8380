using System;

namespace WebMail
{
	/// <summary>
	/// A web mail user (a row of a_users).
	/// </summary>
	public class User
	{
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
}
