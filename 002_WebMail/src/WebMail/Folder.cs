using System;
using System.Collections;

namespace WebMail
{
	/// <summary>
	/// A mail folder of an account (a row of awm_folders): a folder of the IMAP server, or a local one of
	/// a POP3 account.
	/// </summary>
	public class Folder
	{
		public long ID { get; set; } = -1;
		public FolderType Type { get; set; } = FolderType.Custom;
		public string Name { get; set; } = string.Empty;
		public string FullPath { get; set; } = string.Empty;
		public int MessageCount { get; set; }
		public int UnreadMessageCount { get; set; }
		public FolderCollection SubFolders { get; } = new FolderCollection();

		public Folder() { }

		/// <summary>
		/// A folder whose type follows from its name: Inbox, Sent Items (or Sent), Drafts, Trash, else custom.
		/// </summary>
		public Folder(int idAcct, int idParent, string fullPath, string name)
		{
			FullPath = fullPath;
			Name = name;
			switch (name.ToLowerInvariant())
			{
				case "inbox": Type = FolderType.Inbox; break;
				case "sent items":
				case "sent": Type = FolderType.SentItems; break;
				case "drafts": Type = FolderType.Drafts; break;
				case "trash": Type = FolderType.Trash; break;
			}
		}
	}

	/// <summary>awm_folders.type</summary>
	public enum FolderType
	{
		Inbox = 0,
		SentItems = 1,
		Drafts = 2,
		Trash = 3,
		Custom = 4
	}

	public class FolderCollection : CollectionBase
	{
		public void Add(Folder folder)
		{
			List.Add(folder);
		}

		public Folder this[int index]
		{
			get { return (Folder)List[index]; }
		}
	}
}
