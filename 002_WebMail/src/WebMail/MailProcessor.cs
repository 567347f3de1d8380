using System;
using System.Collections.Generic;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Pop3;
using MailKit.Security;
using MimeKit;

namespace WebMail
{
	public delegate void DownloadedMessageHandler(object sender, CheckMailEventArgs e);

	public class CheckMailEventArgs : EventArgs
	{
		public string FolderName { get; set; }
		/// <summary>The number of the message just downloaded, from 1.</summary>
		public int MsgsNumber { get; set; }
		/// <summary>How many messages this folder's check downloads.</summary>
		public int MsgsCount { get; set; }
	}

	/// <summary>
	/// The mail of an account's incoming server (IMAP or POP3, as the account says) against its database
	/// storage: Connect opens both, Synchronize brings new mail in, Disconnect closes both. Every failure
	/// comes out as a WebMailException.
	/// </summary>
	public class MailProcessor
	{
		private readonly DbStorage _db;
		private readonly Account _account;
		private MailService _client;

		public event DownloadedMessageHandler MessageDownloaded;

		public MailProcessor(DbStorage db)
		{
			_db = db;
			_account = db.Account;
		}

		/// <summary>Opens the database and logs in to the incoming server with the account's login and password.</summary>
		public void Connect()
		{
			_db.Connect();
			Run(() =>
			{
				_client = _account.MailIncomingProtocol == IncomingMailProtocol.Pop3 ? (MailService)new Pop3Client() : new ImapClient();
				_client.ServerCertificateValidationCallback = (s, c, h, e) => true;
				_client.Connect(_account.MailIncomingHost, _account.MailIncomingPort, SecureSocketOptions.Auto);
				_client.Authenticate(_account.MailIncomingLogin, _account.MailIncomingPassword);
			});
		}

		public void Disconnect()
		{
			try
			{
				Run(() =>
				{
					if (_client != null && _client.IsConnected) _client.Disconnect(true);
				});
			}
			finally
			{
				if (_client != null) _client.Dispose();
				_client = null;
				_db.Disconnect();
			}
		}

		/// <summary>
		/// IMAP: the server's folders become the account's folders (new ones added, vanished ones removed
		/// with their messages), and each folder's new messages are downloaded, vanished ones removed.
		/// POP3: the local Inbox, Sent Items, Drafts and Trash are made on the first check; the messages
		/// whose UIDL the account doesn't hold yet go to the Inbox, and leave the server unless the
		/// account's mail mode is to leave them there.
		/// </summary>
		public void Synchronize(FolderCollection folders)
		{
			Run(() =>
			{
				if (_client is ImapClient) SynchronizeImap((ImapClient)_client, folders);
				else SynchronizePop3((Pop3Client)_client, folders);
			});
		}

		/// <summary>
		/// Deletes the account's message idMsg: out of Trash, to the account's Trash folder when it has one;
		/// else from the server (POP3: if it is still there) and from the storage.
		/// </summary>
		public void DeleteMessage(int idMsg)
		{
			DeleteMessage(idMsg, true);
		}

		/// <summary>useTrash false: from the server and the storage at once, wherever the message is.</summary>
		public void DeleteMessage(int idMsg, bool useTrash)
		{
			Run(() =>
			{
				WebMailMessage msg = _db.GetMessage(idMsg);
				if (msg == null) throw new WebMailException("No such message: " + idMsg);
				Folder folder = null, trash = null;
				foreach (Folder f in _db.GetFolders())
				{
					if (f.ID == msg.IDFolderDB) folder = f;
					if (f.Type == FolderType.Trash && trash == null) trash = f;
				}
				bool toTrash = useTrash && trash != null && folder.Type != FolderType.Trash;
				ImapClient imap = _client as ImapClient;
				if (imap != null)
				{
					IMailFolder serverFolder = imap.GetFolder(folder.FullPath);
					serverFolder.Open(FolderAccess.ReadWrite);
					UniqueId uid = new UniqueId((uint)msg.IntUid);
					if (toTrash)
					{
						if (msg.Seen) serverFolder.AddFlags(uid, MessageFlags.Seen, true); // read here: read in Trash too
						serverFolder.MoveTo(uid, imap.GetFolder(trash.FullPath));
					}
					else
					{
						serverFolder.AddFlags(uid, MessageFlags.Deleted, true);
						serverFolder.Expunge(new UniqueId[] { uid });
					}
					_db.DeleteMessage(msg.IDMsg); // a message moved to Trash comes in there with the next check
				}
				else if (toTrash)
				{
					_db.MoveMessage(msg.IDMsg, trash);
				}
				else
				{
					int index = ((Pop3Client)_client).GetMessageUids().IndexOf(msg.StrUid);
					if (index >= 0) ((Pop3Client)_client).DeleteMessage(index);
					_db.DeleteMessage(msg.IDMsg);
				}
			});
		}

		/// <summary>
		/// Stores the message (read) in the account's folder: IMAP: on the server (a draft flagged so) and,
		/// when the server tells its uid, in the storage at once (else the next check brings it); POP3: in the storage.
		/// </summary>
		public void SaveMessage(Folder folder, WebMailMessage message)
		{
			Run(() =>
			{
				MimeMessage msg = message.MailBeeMessage.ToMimeMessage();
				ImapClient imap = _client as ImapClient;
				if (imap == null)
				{
					_db.SaveMessage(folder, string.Empty, 0, true, msg);
					return;
				}
				UniqueId? uid = imap.GetFolder(folder.FullPath).Append(msg, MessageFlags.Seen | ((folder.Type == FolderType.Drafts) ? MessageFlags.Draft : MessageFlags.None));
				if (uid.HasValue) _db.SaveMessage(folder, uid.Value.Id.ToString(), uid.Value.Id, true, msg);
			});
		}

		private void SynchronizeImap(ImapClient imap, FolderCollection folders)
		{
			List<Folder> kept = new List<Folder>();
			foreach (IMailFolder serverFolder in imap.GetFolders(imap.PersonalNamespaces[0]))
			{
				if ((serverFolder.Attributes & (FolderAttributes.NoSelect | FolderAttributes.NonExistent)) != 0) continue;
				Folder folder = null;
				foreach (Folder f in folders) if (f.FullPath == serverFolder.FullName) folder = f;
				if (folder == null)
				{
					folder = new Folder(_account.ID, -1, serverFolder.FullName, serverFolder.Name);
					if (serverFolder.FullName != serverFolder.Name) folder.Type = FolderType.Custom;
					_db.CreateFolder(folder);
				}
				kept.Add(folder);

				serverFolder.Open(FolderAccess.ReadOnly);
				Dictionary<string, int> known = _db.GetMessageUids(folder);
				List<IMessageSummary> fresh = new List<IMessageSummary>();
				if (serverFolder.Count > 0)
				{
					foreach (IMessageSummary summary in serverFolder.Fetch(0, -1, new FetchRequest(MessageSummaryItems.UniqueId | MessageSummaryItems.Flags)))
					{
						if (!known.Remove(summary.UniqueId.Id.ToString())) fresh.Add(summary);
					}
				}
				foreach (int idMsg in known.Values) _db.DeleteMessage(idMsg);
				for (int i = 0; i < fresh.Count; i++)
				{
					MimeMessage msg = serverFolder.GetMessage(fresh[i].UniqueId);
					bool seen = fresh[i].Flags.HasValue && (fresh[i].Flags.Value & MessageFlags.Seen) != 0;
					_db.SaveMessage(folder, fresh[i].UniqueId.Id.ToString(), fresh[i].UniqueId.Id, seen, msg);
					OnMessageDownloaded(folder.Name, i + 1, fresh.Count);
				}
				serverFolder.Close();
			}
			foreach (Folder folder in folders) if (!kept.Contains(folder)) _db.DeleteFolder(folder);
		}

		private void SynchronizePop3(Pop3Client pop3, FolderCollection folders)
		{
			Folder inbox = null;
			foreach (Folder f in folders) if (f.Type == FolderType.Inbox && inbox == null) inbox = f;
			if (inbox == null)
			{
				foreach (string name in new string[] { "Inbox", "Sent Items", "Drafts", "Trash" })
				{
					Folder folder = new Folder(_account.ID, -1, name, name);
					_db.CreateFolder(folder);
					if (inbox == null) inbox = folder;
				}
			}

			Dictionary<string, int> known = _db.GetMessageUids(null);
			IList<string> uids = pop3.GetMessageUids();
			List<int> fresh = new List<int>();
			for (int i = 0; i < uids.Count; i++) if (!known.ContainsKey(uids[i])) fresh.Add(i);
			for (int n = 0; n < fresh.Count; n++)
			{
				_db.SaveMessage(inbox, uids[fresh[n]], 0, false, pop3.GetMessage(fresh[n]));
				if (_account.MailMode == MailMode.DeleteMessagesFromServer) pop3.DeleteMessage(fresh[n]);
				OnMessageDownloaded(inbox.Name, n + 1, fresh.Count);
			}
		}

		private void OnMessageDownloaded(string folderName, int number, int count)
		{
			if (MessageDownloaded != null)
			{
				MessageDownloaded(this, new CheckMailEventArgs { FolderName = folderName, MsgsNumber = number, MsgsCount = count });
			}
		}

		private static void Run(Action action)
		{
			try
			{
				action();
			}
			catch (WebMailException)
			{
				throw;
			}
			catch (Exception ex)
			{
				throw new WebMailException(ex.Message, ex);
			}
		}
	}
}
