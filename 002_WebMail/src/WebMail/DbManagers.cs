using System;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace WebMail
{
	/// <summary>The MySQL (MariaDB) manager of the admin panel's connection test.</summary>
	public class MySqlDbManager : DbManager
	{
	}

	/// <summary>Connection test of an MS SQL Server database (SqlClient).</summary>
	public class MsSqlDbManager : DbManager
	{
		private DbConnection _other;

		public override void Connect(string connectionString)
		{
			_other = Open(() => new SqlConnection(connectionString));
		}

		public override void Disconnect()
		{
			if (_other != null) _other.Close();
			_other = null;
		}

		internal static DbConnection Open(Func<DbConnection> create)
		{
			try
			{
				DbConnection connection = create();
				connection.Open();
				return connection;
			}
			catch (Exception ex)
			{
				throw new WebMailDatabaseException(ex.Message, ex);
			}
		}
	}

	/// <summary>Connection test of an MS Access database file (OLE DB).</summary>
	public class MsAccessDbManager : DbManager
	{
		public override void Connect(string connectionString)
		{
			MsSqlDbManager.Open(() => new OleDbConnection(connectionString)).Close();
		}
	}
}
