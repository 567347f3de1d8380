using System.IO;

namespace WebMail
{
	/// <summary>
	/// A message file of a mail-server folder: its file name and its uid, the name without the
	/// ":2,flags" info part of a maildir name.
	/// </summary>
	public class FileMessage
	{
		private readonly string _dir;

		public string UID = string.Empty;
		public string FileName = string.Empty;

		public FileMessage(string dir)
		{
			_dir = dir;
		}

		/// <summary>byUid: value is a uid whose file is looked for in the folder; else value is the file name.</summary>
		public void Load(string value, bool byUid)
		{
			if (!byUid)
			{
				FileName = value;
				UID = value.Split(':')[0];
				return;
			}
			foreach (string file in Directory.GetFiles(_dir))
			{
				if (Path.GetFileName(file).Split(':')[0] == value)
				{
					Load(Path.GetFileName(file), false);
					return;
				}
			}
			throw new FileNotFoundException(value);
		}
	}

	/// <summary>The mail server's file storage of an account.</summary>
	public class WmServerFS
	{
		public WmServerFS(Account account)
		{
		}
	}
}
