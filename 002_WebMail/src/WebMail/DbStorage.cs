using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text.RegularExpressions;

namespace WebMail
{
	/// <summary>
	/// The web mail's tables on the database of the settings: which there are, and creating one
	/// from its statement in the data folder's schema.sql under a table prefix.
	/// </summary>
	public class DbStorage : DbManager
	{
		private readonly string _dataFolder;

		public DbStorage(string dataFolder) : base(new Settings().CreateInstance(dataFolder))
		{
			_dataFolder = dataFolder;
		}

		public string[] GetTablesNames()
		{
			List<string> names = new List<string>();
			foreach (DataRow row in ExecuteQuery("SHOW TABLES").Rows)
			{
				names.Add(row[0].ToString());
			}
			return names.ToArray();
		}

		public void CreateTable(string table, string prefix)
		{
			string schema = File.ReadAllText(Path.Combine(_dataFolder, "schema.sql"));
			Match create = Regex.Match(schema, @"CREATE TABLE IF NOT EXISTS " + table + @" \([^;]*;");
			if (!create.Success)
			{
				throw new WebMailDatabaseException("No table " + table + " in schema.sql");
			}
			ExecuteNonQuery("CREATE TABLE " + prefix + create.Value.Substring("CREATE TABLE IF NOT EXISTS ".Length));
		}
	}

	public class DbStorageCreator
	{
		public static DbStorage CreateDatabaseStorage(Account account, string dataFolder)
		{
			return new DbStorage(dataFolder);
		}
	}
}
