using System;
using System.Data;

namespace WebMail
{
	/// <summary>
	/// An admin of some domains (a row of awm_subadmins); the password is kept as
	/// AdminPanelUtils.EncryptPassword gives it.
	/// </summary>
	public class Subadmin
	{
		public int ID { get; set; }
		public string Login { get; set; } = string.Empty;
		public string Password { get; set; } = string.Empty;
		public string Description { get; set; } = string.Empty;

		/// <summary>The subadmin of that login, or null.</summary>
		public static Subadmin GetSubadmin(string login)
		{
			DbManager dbm = new DbManagerCreator().CreateDbManager(Utils.GetDataFolderPath());
			try
			{
				dbm.Connect();
				return dbm.SelectSubadmin(login);
			}
			finally
			{
				dbm.Disconnect();
			}
		}

		internal static Subadmin Parse(DataRow row)
		{
			Subadmin subadmin = new Subadmin();
			subadmin.ID = Convert.ToInt32(row["id_admin"]);
			subadmin.Login = row["login"].ToString();
			subadmin.Password = row["password"].ToString();
			subadmin.Description = row["description"].ToString();
			return subadmin;
		}
	}
}
