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
		public override void Connect(string connectionString)
		{
			Open(() => new SqlConnection(connectionString));
		}

		/// <summary>Opens and closes the connection that create makes.</summary>
		internal static void Open(Func<DbConnection> create)
		{
			try
			{
				using (DbConnection connection = create())
				{
					connection.Open();
				}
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
			MsSqlDbManager.Open(() =>
			{
				// Mono has no OleDb: a connection's constructor throws, and then the finalizer of the half-made
				// object throws too, which ends the process. ReleaseObjectPool throws alike and leaves nothing behind.
				OleDbConnection.ReleaseObjectPool();
				return new OleDbConnection(connectionString);
			});
		}
	}
}
