using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Search;
using MimeKit;
using MySql.Data.MySqlClient;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WebMail.Tests
{
	/// <summary>
	/// A test database (WEBMAIL_TEST_DB, default webmail_test) made fresh from the shipped schema once a
	/// run, and a data folder that is the site's App_Data pointing at it.
	/// </summary>
	public static class TestData
	{
		public static readonly string RepoRoot = FindRepoRoot();
		public static readonly string SiteRoot = Path.Combine(RepoRoot, "002_WebMail", "src", "WebMail");
		public static readonly string DbName = Environment.GetEnvironmentVariable("WEBMAIL_TEST_DB") ?? "webmail_test";
		private static readonly Lazy<string> _dataFolder = new Lazy<string>(CreateDataFolder);

		public static string DataFolder { get { return _dataFolder.Value; } }

		public static string ConnectionString(string db)
		{
			return "Server=127.0.0.1;Uid=webmail;Pwd=webmail;SslMode=None;CharSet=utf8mb4;Database=" + db;
		}

		private static string FindRepoRoot()
		{
			string dir = Path.GetDirectoryName(typeof(TestData).Assembly.Location);
			while (!File.Exists(Path.Combine(dir, "WebMail.sln"))) dir = Path.GetDirectoryName(dir);
			return dir;
		}

		public static void CopyTree(string from, string to)
		{
			Directory.CreateDirectory(to);
			foreach (string dir in Directory.GetDirectories(from, "*", SearchOption.AllDirectories))
				Directory.CreateDirectory(dir.Replace(from, to));
			foreach (string file in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
				File.Copy(file, file.Replace(from, to), true);
		}

		private static string CreateDataFolder()
		{
			using (MySqlConnection connection = new MySqlConnection(ConnectionString("")))
			{
				connection.Open();
				new MySqlCommand("DROP DATABASE IF EXISTS " + DbName + "; CREATE DATABASE " + DbName, connection).ExecuteNonQuery();
				connection.ChangeDatabase(DbName);
				new MySqlScript(connection, File.ReadAllText(Path.Combine(SiteRoot, "App_Data", "schema.sql"))).Execute();
			}
			// the site's App_Data, in a temporary folder whose settings name the test database
			string folder = Path.Combine(Path.GetTempPath(), "webmail-test-" + Guid.NewGuid().ToString("N"));
			CopyTree(Path.Combine(SiteRoot, "App_Data"), folder);
			string settings = Path.Combine(folder, "settings.xml");
			File.WriteAllText(settings, File.ReadAllText(settings).Replace("<DbName>webmail</DbName>", "<DbName>" + DbName + "</DbName>"));
			return folder;
		}

		/// <summary>Runs sql on the test database; parameters as name, value, ... Returns the last insert id.</summary>
		public static long Sql(string sql, params object[] pars)
		{
			string unused = DataFolder;
			using (MySqlConnection connection = new MySqlConnection(ConnectionString(DbName)))
			using (MySqlCommand cmd = new MySqlCommand(sql, connection))
			{
				for (int i = 0; i + 1 < pars.Length; i += 2) cmd.Parameters.AddWithValue((string)pars[i], pars[i + 1]);
				connection.Open();
				cmd.ExecuteNonQuery();
				return cmd.LastInsertedId;
			}
		}

		public static object Scalar(string sql, params object[] pars)
		{
			string unused = DataFolder;
			using (MySqlConnection connection = new MySqlConnection(ConnectionString(DbName)))
			using (MySqlCommand cmd = new MySqlCommand(sql, connection))
			{
				for (int i = 0; i + 1 < pars.Length; i += 2) cmd.Parameters.AddWithValue((string)pars[i], pars[i + 1]);
				connection.Open();
				return cmd.ExecuteScalar();
			}
		}

		/// <summary>
		/// A user with a default account on the local mail servers for the local mail user (password = name).
		/// Returns (user id, account id).
		/// </summary>
		public static Tuple<int, int> AddUser(string mailUser)
		{
			int user = (int)Sql("INSERT INTO a_users (deleted) VALUES (0)");
			int acct = (int)Sql(@"INSERT INTO awm_accounts (id_user, def_acct, email, mail_protocol, mail_inc_host, mail_inc_login, mail_inc_pass, mail_inc_port,
				mail_out_host, mail_out_port) VALUES (@u, 1, @e, 1, '127.0.0.1', @l, @l, 143, '127.0.0.1', 25)",
				"@u", user, "@e", mailUser + "@localhost", "@l", mailUser);
			return Tuple.Create(user, acct);
		}

		/// <summary>Messages of the local mail user's inbox whose subject holds the text, waiting up to 10 s for count of them.</summary>
		public static List<MimeMessage> WaitForMail(string mailUser, string subjectText, int count)
		{
			List<MimeMessage> found = new List<MimeMessage>();
			for (int i = 0; i < 50 && found.Count < count; i++)
			{
				if (i > 0) Thread.Sleep(200);
				using (ImapClient imap = new ImapClient())
				{
					imap.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None);
					imap.Authenticate(mailUser, mailUser);
					imap.Inbox.Open(FolderAccess.ReadOnly);
					found = imap.Inbox.Search(SearchQuery.SubjectContains(subjectText)).Select(uid => imap.Inbox.GetMessage(uid)).ToList();
					imap.Disconnect(true);
				}
			}
			return found;
		}
	}
}
