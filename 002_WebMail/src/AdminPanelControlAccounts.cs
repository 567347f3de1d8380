/*
 * The accounts that may log in to the mail server's control interface: the lines
 * "name"<TAB>"password" of its ctrlaccounts.tab, the password encoded as the server keeps it (each
 * byte XOR 101, in hex), read and written through the control interface.
 */
using System;
using System.Collections.Generic;
using System.Text;
using WebMail;
using XMailAdminProxy;

public class AdminPanelControlAccounts
{
	public const string FileName = "ctrlaccounts.tab";

	public class AdminPanelControlAccount
	{
		public string Name { get; set; }
		/// <summary>The password: plain when it is given, encoded when it is read from the file.</summary>
		public string Password { get; set; }
	}

	public static List<AdminPanelControlAccount> GetControlAccounts()
	{
		List<AdminPanelControlAccount> accounts = new List<AdminPanelControlAccount>();
		foreach (string line in ReadWrite(null).Split('\n'))
		{
			string[] fields = line.Trim().Split('\t');
			if (fields.Length < 2 || fields[0].StartsWith("#")) continue;
			accounts.Add(new AdminPanelControlAccount { Name = fields[0].Trim('"'), Password = fields[1].Trim('"') });
		}
		return accounts;
	}

	public static void AddControlAccount(AdminPanelControlAccount account)
	{
		List<AdminPanelControlAccount> accounts = GetControlAccounts();
		if (string.IsNullOrEmpty(account.Name) || accounts.Exists(a => a.Name == account.Name))
		{
			throw new WebMailException("The account has no name or exists already.");
		}
		accounts.Add(new AdminPanelControlAccount { Name = account.Name, Password = Encode(account.Password) });
		Save(accounts);
	}

	public static void DeleteControlAccount(AdminPanelControlAccount account)
	{
		List<AdminPanelControlAccount> accounts = GetControlAccounts();
		accounts.RemoveAll(a => a.Name == account.Name);
		Save(accounts);
	}

	public static void SetControlAccountPassword(string name, string password)
	{
		List<AdminPanelControlAccount> accounts = GetControlAccounts();
		AdminPanelControlAccount found = accounts.Find(a => a.Name == name);
		if (found == null) throw new WebMailException("No such account.");
		found.Password = Encode(password);
		Save(accounts);
	}

	private static void Save(List<AdminPanelControlAccount> accounts)
	{
		StringBuilder text = new StringBuilder();
		foreach (AdminPanelControlAccount account in accounts)
		{
			text.AppendFormat("\"{0}\"\t\"{1}\"\n", account.Name, account.Password);
		}
		ReadWrite(text.ToString());
	}

	/// <summary>Writes the file's text when one is given; returns the text the file held.</summary>
	private static string ReadWrite(string text)
	{
		XMLayer layer = XMServer.CreateXMLayer();
		layer.Login();
		try
		{
			string old = layer.GetConfigFile(FileName);
			if (text != null) layer.SetConfigFile(FileName, text);
			return old;
		}
		finally
		{
			layer.Logout();
		}
	}

	private static string Encode(string password)
	{
		StringBuilder hex = new StringBuilder();
		foreach (byte b in Encoding.UTF8.GetBytes(password ?? string.Empty))
		{
			hex.Append(((byte)(b ^ 101)).ToString("x2"));
		}
		return hex.ToString();
	}
}
