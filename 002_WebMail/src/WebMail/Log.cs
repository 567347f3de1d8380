using System;
using System.IO;

namespace WebMail
{
	/// <summary>
	/// Appends to the log file of Utils.GetLogFilePath while the settings enable logging.
	/// </summary>
	public class Log
	{
		public static void WriteLine(string where, string text)
		{
			Write(string.Format("{0}: {1}", where, text));
		}

		public static void WriteException(Exception ex)
		{
			Write(ex.ToString());
		}

		public static void Write(string text)
		{
			try
			{
				if (!new Settings().CreateInstance(Utils.GetDataFolderPath()).Common.EnableLogging) return;
				string path = Utils.GetLogFilePath();
				Directory.CreateDirectory(Path.GetDirectoryName(path));
				File.AppendAllText(path, string.Format("[{0:yyyy-MM-dd HH:mm:ss}] {1}{2}", DateTime.Now, text, Environment.NewLine));
			}
			catch (Exception)
			{
				// the log must never break the action that writes to it
			}
		}
	}
}
