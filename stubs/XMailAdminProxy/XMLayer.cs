// Stand-in for the mail server's control interface (see XMailAdminProxy.csproj). Where the real
// client sends commands to the server's control port, an XMLayer does their work on the server's
// configuration folder, laid out as XMail keeps it: server.tab (the server's variables),
// ctrlaccounts.tab (the control accounts), domains.tab (the mail domains), mailusers.tab (the users
// of the domains), domains/<domain>/<user>/ (a user's folder, with its variables in user.tab),
// filters.in.tab (the filters of incoming mail), filters/axav.ini (the antivirus filter's settings)
// and logs/ (the services' logs). The lines of a table are tab-separated quoted fields; passwords
// are kept encoded (each byte XOR 101, in hex).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace XMailAdminProxy
{
	public class XMLayer
	{
		private readonly string _folder;
		private readonly string _login;
		private readonly string _password;
		private bool _loggedIn;

		/// <summary>A session of the control account login on the server of configFolder.</summary>
		public XMLayer(string configFolder, string login, string password)
		{
			_folder = configFolder;
			_login = login ?? string.Empty;
			_password = password ?? string.Empty;
		}

		/// <summary>Opens the session: the login and password must be those of a control account.</summary>
		public void Login()
		{
			foreach (string[] account in ReadTab("ctrlaccounts.tab"))
			{
				if (account.Length > 1 && account[0] == _login && account[1] == EncodePassword(_password))
				{
					_loggedIn = true;
					return;
				}
			}
			throw new Exception("Authentication failed");
		}

		public void Logout()
		{
			CheckLogin();
			_loggedIn = false;
		}

		/// <summary>The domains of the server, one quoted name a line, ended by a line ".".</summary>
		public string ListDomains()
		{
			CheckLogin();
			StringBuilder list = new StringBuilder();
			foreach (string[] domain in ReadTab("domains.tab"))
			{
				list.Append('"').Append(domain[0]).Append("\"\r\n");
			}
			return list.Append(".\r\n").ToString();
		}

		/// <summary>The number of users of the domain ("*": of all domains).</summary>
		public int GetTotalUsers(string domain)
		{
			CheckLogin();
			int count = 0;
			foreach (string[] user in ReadTab("mailusers.tab"))
			{
				if (domain == "*" || Same(user[0], domain)) count++;
			}
			return count;
		}

		/// <summary>Adds a user (usertype "U") or a mailing list ("M") to a domain of the server.</summary>
		public void UserAdd(string domain, string username, string password, string usertype)
		{
			CheckLogin();
			bool known = false;
			foreach (string[] d in ReadTab("domains.tab")) known |= Same(d[0], domain);
			if (!known) throw new Exception("Domain not handled: " + domain);
			string folder = UserFolder(domain, username);
			List<string[]> users = ReadTab("mailusers.tab");
			int id = 1;
			foreach (string[] user in users)
			{
				if (Same(user[0], domain) && Same(user[1], username)) throw new Exception("User already exists: " + username + "@" + domain);
				id = Math.Max(id, int.Parse(user[3], CultureInfo.InvariantCulture) + 1);
			}
			users.Add(new string[] { domain, username, EncodePassword(password), id.ToString(CultureInfo.InvariantCulture), username, usertype });
			Directory.CreateDirectory(usertype == "M" ? folder : Path.Combine(folder, "mailbox"));
			WriteTab(Path.Combine(folder, "user.tab"), new List<string[]>());
			WriteTab("mailusers.tab", users);
		}

		/// <summary>Removes a user of a domain and its folder.</summary>
		public void UserDel(string domain, string username)
		{
			CheckLogin();
			List<string[]> users = ReadTab("mailusers.tab");
			if (users.RemoveAll(user => Same(user[0], domain) && Same(user[1], username)) == 0)
			{
				throw new Exception("User not found: " + username + "@" + domain);
			}
			WriteTab("mailusers.tab", users);
			string folder = UserFolder(domain, username);
			if (Directory.Exists(folder)) Directory.Delete(folder, true);
		}

		/// <summary>Sets the password of a user of a domain.</summary>
		public void UserPasswd(string domain, string username, string password)
		{
			CheckLogin();
			List<string[]> users = ReadTab("mailusers.tab");
			string[] found = users.Find(user => Same(user[0], domain) && Same(user[1], username));
			if (found == null) throw new Exception("User not found: " + username + "@" + domain);
			found[2] = EncodePassword(password);
			WriteTab("mailusers.tab", users);
		}

		/// <summary>Sets a variable of a user (user.tab in its folder).</summary>
		public void UserVarsSet(string domain, string username, string name, string value)
		{
			CheckLogin();
			string file = Path.Combine(UserFolder(domain, username), "user.tab");
			if (!File.Exists(file)) throw new Exception("User not found: " + username + "@" + domain);
			List<string[]> vars = ReadTab(file);
			vars.RemoveAll(v => v[0] == name);
			vars.Add(new string[] { name, value });
			WriteTab(file, vars);
		}

		/// <summary>The text of a file of the folder (a path relative to it).</summary>
		public string GetConfigFile(string file)
		{
			CheckLogin();
			return File.ReadAllText(ConfigPath(file));
		}

		public void SetConfigFile(string file, string text)
		{
			CheckLogin();
			File.WriteAllText(ConfigPath(file), text);
		}

		/// <summary>The files of a folder of the folder that match the pattern (* and ?), by name: a quoted name and the size a line, ended by a line ".".</summary>
		public string ListFiles(string folder, string pattern)
		{
			CheckLogin();
			StringBuilder list = new StringBuilder();
			string path = ConfigPath(folder);
			if (Directory.Exists(path))
			{
				string[] files = Directory.GetFiles(path, pattern);
				Array.Sort(files, StringComparer.Ordinal);
				foreach (string file in files)
				{
					list.Append('"').Append(Path.GetFileName(file)).Append("\"\t\"").Append(new FileInfo(file).Length).Append("\"\r\n");
				}
			}
			return list.Append(".\r\n").ToString();
		}

		public string GetFilterTab()
		{
			return GetConfigFile("filters.in.tab");
		}

		public void SetFilterTab(string text)
		{
			SetConfigFile("filters.in.tab", text);
		}

		public string GetAxavIni()
		{
			return GetConfigFile("filters/axav.ini");
		}

		public void SetAxavIni(string text)
		{
			SetConfigFile("filters/axav.ini", text);
		}

		private string ConfigPath(string file)
		{
			return Path.Combine(_folder, file);
		}

		private void CheckLogin()
		{
			if (!_loggedIn) throw new Exception("Not logged in");
		}

		private string UserFolder(string domain, string username)
		{
			foreach (string name in new string[] { domain, username })
			{
				if (name.Length == 0 || name.StartsWith(".") || name.IndexOfAny(new char[] { '/', '\\', '"', '\t' }) >= 0)
				{
					throw new Exception("Invalid name: " + name);
				}
			}
			return Path.Combine(Path.Combine(Path.Combine(_folder, "domains"), domain.ToLowerInvariant()), username.ToLowerInvariant());
		}

		private static bool Same(string a, string b)
		{
			return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>The lines of a table (a path relative to the folder), without comments and blank lines.</summary>
		private List<string[]> ReadTab(string file)
		{
			List<string[]> lines = new List<string[]>();
			string path = Path.Combine(_folder, file);
			if (!File.Exists(path)) return lines;
			foreach (string line in File.ReadAllLines(path))
			{
				if (line.Trim().Length == 0 || line.TrimStart().StartsWith("#")) continue;
				string[] fields = line.Split('\t');
				for (int i = 0; i < fields.Length; i++) fields[i] = fields[i].Trim().Trim('"');
				lines.Add(fields);
			}
			return lines;
		}

		private void WriteTab(string file, List<string[]> lines)
		{
			StringBuilder text = new StringBuilder();
			foreach (string[] fields in lines)
			{
				text.Append('"').Append(string.Join("\"\t\"", fields)).Append("\"\n");
			}
			File.WriteAllText(Path.Combine(_folder, file), text.ToString());
		}

		private static string EncodePassword(string password)
		{
			StringBuilder hex = new StringBuilder();
			foreach (byte b in Encoding.UTF8.GetBytes(password))
			{
				hex.Append(((byte)(b ^ 101)).ToString("x2"));
			}
			return hex.ToString();
		}
	}
}
