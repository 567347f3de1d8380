using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using MailBee.Mime;
using MimeKit;

namespace WebMail
{
	/// <summary>
	/// The folders (awm_folders) and messages (awm_messages, the whole MIME text in awm_messages_body) of
	/// one account in the database, and the tables themselves (which there are, creating one from its
	/// statement in the data folder's schema.sql under a table prefix). Connect before the calls and
	/// Disconnect after them.
	/// </summary>
	public class DbStorage : DbManager
	{
		private readonly Account _account;
		private readonly string _dataFolder;

		public DbStorage(Account account, string dataFolder) : base(new Settings().CreateInstance(dataFolder))
		{
			_account = account;
			_dataFolder = dataFolder;
		}

		public Account Account
		{
			get { return _account; }
		}

		/// <summary>The account's folders with their message counts: Inbox, Sent Items, Drafts, Trash, then the others by path.</summary>
		public FolderCollection GetFolders()
		{
			DataTable table = ExecuteQuery(@"SELECT f.id_folder, f.type, f.name, f.full_path, COUNT(m.id_msg) AS msg_count, COALESCE(SUM(1 - m.seen), 0) AS unread_count
				FROM #__awm_folders f LEFT JOIN #__awm_messages m ON m.id_folder_db = f.id_folder
				WHERE f.id_acct = @id_acct GROUP BY f.id_folder, f.type, f.name, f.full_path ORDER BY f.type, f.full_path", "@id_acct", _account.ID);
			FolderCollection folders = new FolderCollection();
			foreach (DataRow row in table.Rows)
			{
				Folder folder = new Folder();
				folder.ID = Convert.ToInt64(row["id_folder"]);
				folder.Type = (FolderType)Convert.ToInt32(row["type"]);
				folder.Name = row["name"].ToString();
				folder.FullPath = row["full_path"].ToString();
				folder.MessageCount = Convert.ToInt32(row["msg_count"]);
				folder.UnreadMessageCount = Convert.ToInt32(row["unread_count"]);
				folders.Add(folder);
			}
			return folders;
		}

		public void CreateFolder(Folder folder)
		{
			folder.ID = Convert.ToInt64(ExecuteScalar(@"INSERT INTO #__awm_folders (id_acct, type, name, full_path) VALUES (@id_acct, @type, @name, @full_path);
				SELECT LAST_INSERT_ID()", "@id_acct", _account.ID, "@type", (int)folder.Type, "@name", folder.Name, "@full_path", folder.FullPath));
		}

		/// <summary>Deletes the folder with its messages.</summary>
		public void DeleteFolder(Folder folder)
		{
			ExecuteNonQuery(@"DELETE b FROM #__awm_messages_body b JOIN #__awm_messages m ON m.id_msg = b.id_msg WHERE m.id_folder_db = @id_folder;
				DELETE FROM #__awm_messages WHERE id_folder_db = @id_folder; DELETE FROM #__awm_folders WHERE id_folder = @id_folder", "@id_folder", folder.ID);
		}

		/// <summary>The messages' ids by their server uid (StrUid), of the folder or, when it is null, of the whole account.</summary>
		public Dictionary<string, int> GetMessageUids(Folder folder)
		{
			DataTable table = ExecuteQuery("SELECT id_msg, str_uid FROM #__awm_messages WHERE id_acct = @id_acct AND (@id_folder = -1 OR id_folder_db = @id_folder)",
				"@id_acct", _account.ID, "@id_folder", folder == null ? -1 : folder.ID);
			Dictionary<string, int> uids = new Dictionary<string, int>();
			foreach (DataRow row in table.Rows) uids[row["str_uid"].ToString()] = Convert.ToInt32(row["id_msg"]);
			return uids;
		}

		public void SaveMessage(Folder folder, string strUid, long intUid, bool seen, MimeMessage msg)
		{
			MemoryStream raw = new MemoryStream();
			msg.WriteTo(raw);
			ExecuteNonQuery(@"INSERT INTO #__awm_messages (id_acct, id_folder_db, str_uid, int_uid, from_msg, to_msg, subject, msg_date, size, attachments, seen)
				VALUES (@id_acct, @id_folder, @str_uid, @int_uid, @from_msg, @to_msg, @subject, @msg_date, @size, @attachments, @seen);
				INSERT INTO #__awm_messages_body (id_msg, msg) VALUES (LAST_INSERT_ID(), @msg)",
				"@id_acct", _account.ID, "@id_folder", folder.ID, "@str_uid", strUid, "@int_uid", intUid, "@from_msg", msg.From.ToString(),
				"@to_msg", msg.To.ToString(), "@subject", msg.Subject ?? string.Empty, "@msg_date", msg.Date.UtcDateTime, "@size", raw.Length,
				"@attachments", msg.Attachments.Any(), "@seen", seen, "@msg", raw.ToArray());
		}

		public void DeleteMessage(int idMsg)
		{
			ExecuteNonQuery("DELETE FROM #__awm_messages_body WHERE id_msg = @id_msg; DELETE FROM #__awm_messages WHERE id_msg = @id_msg", "@id_msg", idMsg);
		}

		public void MoveMessage(int idMsg, Folder folder)
		{
			ExecuteNonQuery("UPDATE #__awm_messages SET id_folder_db = @id_folder WHERE id_msg = @id_msg", "@id_folder", folder.ID, "@id_msg", idMsg);
		}

		public void SetMessageSeen(int idMsg)
		{
			ExecuteNonQuery("UPDATE #__awm_messages SET seen = 1 WHERE id_msg = @id_msg", "@id_msg", idMsg);
		}

		/// <summary>
		/// One page of the folder's messages, newest first, whose subject, sender or recipients hold lookFor
		/// (all when it is empty); count: how many match, unread: the folder's unread messages.
		/// </summary>
		public WebMailMessageCollection GetMessages(long idFolder, int page, int perPage, string lookFor, out int count, out int unread)
		{
			string like = "%" + (lookFor ?? string.Empty).Replace("\\", "\\\\").Replace("%", "\\%").Replace("_", "\\_") + "%";
			const string where = " WHERE m.id_acct = @id_acct AND m.id_folder_db = @id_folder AND (m.subject LIKE @like OR m.from_msg LIKE @like OR m.to_msg LIKE @like)";
			count = Convert.ToInt32(ExecuteScalar("SELECT COUNT(*) FROM #__awm_messages m" + where, "@id_acct", _account.ID, "@id_folder", idFolder, "@like", like));
			unread = Convert.ToInt32(ExecuteScalar("SELECT COUNT(*) FROM #__awm_messages WHERE id_folder_db = @id_folder AND seen = 0", "@id_folder", idFolder));
			DataTable table = ExecuteQuery("SELECT m.*, f.full_path FROM #__awm_messages m JOIN #__awm_folders f ON f.id_folder = m.id_folder_db"
				+ where + " ORDER BY m.msg_date DESC, m.id_msg DESC LIMIT @skip, @take",
				"@id_acct", _account.ID, "@id_folder", idFolder, "@like", like, "@skip", (Math.Max(page, 1) - 1) * perPage, "@take", perPage);
			WebMailMessageCollection messages = new WebMailMessageCollection();
			foreach (DataRow row in table.Rows)
			{
				WebMailMessage msg = new WebMailMessage(_account);
				msg.FromMsg = new EmailAddress(row["from_msg"].ToString());
				msg.ToMsg = new EmailAddressCollection(row["to_msg"].ToString());
				msg.Subject = row["subject"].ToString();
				msg.MsgDate = row["msg_date"] == DBNull.Value ? DateTime.MinValue : (DateTime)row["msg_date"];
				msg.Attachments = Convert.ToBoolean(row["attachments"]);
				msg.Seen = Convert.ToBoolean(row["seen"]);
				SetIds(msg, row);
				messages.Add(msg);
			}
			return messages;
		}

		/// <summary>The account's message with its MIME content, or null.</summary>
		public WebMailMessage GetMessage(int idMsg)
		{
			DataTable table = ExecuteQuery(@"SELECT m.*, b.msg, f.full_path FROM #__awm_messages m JOIN #__awm_messages_body b ON b.id_msg = m.id_msg
				JOIN #__awm_folders f ON f.id_folder = m.id_folder_db WHERE m.id_msg = @id_msg AND m.id_acct = @id_acct", "@id_msg", idMsg, "@id_acct", _account.ID);
			if (table.Rows.Count == 0) return null;
			MailMessage mime = new MailMessage();
			mime.LoadMessage((byte[])table.Rows[0]["msg"]);
			WebMailMessage msg = new WebMailMessage(_account);
			msg.Init(mime, true, null);
			SetIds(msg, table.Rows[0]);
			return msg;
		}

		private static void SetIds(WebMailMessage msg, DataRow row)
		{
			msg.IDMsg = Convert.ToInt32(row["id_msg"]);
			msg.StrUid = row["str_uid"].ToString();
			msg.IntUid = Convert.ToInt64(row["int_uid"]);
			msg.IDFolderDB = Convert.ToInt64(row["id_folder_db"]);
			msg.FolderFullName = row["full_path"].ToString();
			msg.Size = Convert.ToInt64(row["size"]);
			msg.Seen = Convert.ToBoolean(row["seen"]);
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
			ExecuteNonQuery("CREATE TABLE IF NOT EXISTS " + prefix + create.Value.Substring("CREATE TABLE IF NOT EXISTS ".Length));
		}

		/// <summary>
		/// Adds the column field to the table when it lacks it, as schema.sql defines it there; a field
		/// that schema.sql does not give the table is none of this version's and is left alone.
		/// </summary>
		public void AlterTable(string table, string field, string prefix)
		{
			string schema = File.ReadAllText(Path.Combine(_dataFolder, "schema.sql"));
			Match column = Regex.Match(Regex.Match(schema, @"CREATE TABLE IF NOT EXISTS " + table + @" \([^;]*;").Value,
				@"^\s*(`?" + field + @"`?\s[^\r\n]*?),?\r?$", RegexOptions.Multiline);
			if (!column.Success)
			{
				return;
			}
			object count = ExecuteScalar(@"SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()
				AND TABLE_NAME = @table AND COLUMN_NAME = @field", "@table", prefix + table, "@field", field);
			if (Convert.ToInt32(count) == 0)
			{
				ExecuteNonQuery("ALTER TABLE " + prefix + table + " ADD COLUMN " + column.Groups[1].Value);
			}
		}

		/// <summary>Indexes the column of the table (its whole name) under the name table + suffix, unless it has that index.</summary>
		public void CreateIndex(string table, string suffix, string column)
		{
			ExecuteNonQuery("CREATE INDEX IF NOT EXISTS " + table + suffix + " ON " + table + " (" + column + ")");
		}

		/// <summary>A user none of whose calendars is active gets them all active.</summary>
		public void UpdateActiveCalendars()
		{
			ExecuteNonQuery(@"UPDATE #__acal_calendars c LEFT JOIN (SELECT DISTINCT user_id FROM #__acal_calendars WHERE calendar_active = 1) a
				ON a.user_id = c.user_id SET c.calendar_active = 1 WHERE a.user_id IS NULL");
		}
	}

	public class DbStorageCreator
	{
		public static DbStorage CreateDatabaseStorage(Account account)
		{
			return CreateDatabaseStorage(account, Utils.GetDataFolderPath());
		}

		public static DbStorage CreateDatabaseStorage(Account account, string dataFolder)
		{
			return new DbStorage(account, dataFolder);
		}
	}
}
