using System;
using System.Collections.Generic;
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
			return DbManager.Use(dbm => dbm.SelectSubadmin(login));
		}

		/// <summary>The subadmin of that id, or null.</summary>
		public static Subadmin GetSubadmin(int id)
		{
			return DbManager.Use(dbm => dbm.SelectSubadmin(id));
		}

		/// <summary>A page of the subadmins whose login or description holds condition, sorted by login or description.</summary>
		public static SubadminCollection GetSubadmins(int page, int pageSize, string orderBy, bool asc, string condition)
		{
			return DbManager.Use(dbm => dbm.SelectSubadmins(page, pageSize, orderBy, asc, condition));
		}

		/// <summary>The number of subadmins whose login or description holds condition.</summary>
		public static int Count(string condition)
		{
			return DbManager.Use(dbm => dbm.SelectSubadminsCount(condition));
		}

		/// <summary>
		/// A new subadmin of the domains of the ids ("0": the users not in a domain); the password in
		/// the form AdminPanelUtils.EncryptPassword gives.
		/// </summary>
		public static void Create(string login, string password, string description, List<string> domainIds)
		{
			CheckLogin(login);
			DbManager.Use(dbm => dbm.SaveSubadmin(dbm.InsertSubadmin(login, password, description), domainIds));
		}

		public static void Update(int id, string login, string password, string description, List<string> domainIds)
		{
			CheckLogin(login);
			DbManager.Use(dbm =>
			{
				dbm.UpdateSubadmin(id, login, password, description);
				dbm.SaveSubadmin(id, domainIds);
			});
		}

		public static void Delete(int id)
		{
			DbManager.Use(dbm =>
			{
				dbm.DeleteSubadmin(id);
				dbm.SaveSubadmin(id, null);
			});
		}

		/// <summary>The ids of the subadmin's domains (0: the users not in a domain).</summary>
		public static List<int> GetDomainsId(int id)
		{
			return DbManager.Use(dbm => dbm.SelectSubadminDomainIds(id));
		}

		/// <summary>The subadmin's domains.</summary>
		public static DomainCollection GetDomains(int id)
		{
			return DbManager.Use(dbm => dbm.SelectSubadminDomains(id));
		}

		public static bool IsSubadminDomain(int id, int idDomain)
		{
			return GetDomainsId(id).Contains(idDomain);
		}

		/// <summary>An admin logs in with a login: none is refused.</summary>
		private static void CheckLogin(string login)
		{
			if (string.IsNullOrWhiteSpace(login)) throw new WebMailException("Login can't be empty.");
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

	public class SubadminCollection : List<Subadmin>
	{
	}
}
