using System;
using System.Globalization;
using XMailAdminProxy;

namespace WebMail
{
	/// <summary>
	/// The users of the mail server's domains, kept through its control interface.
	/// </summary>
	public class XMUser
	{
		/// <summary>
		/// Adds the user (a mailing list when mailingList) with a mailbox of mboxSize KB; a closed
		/// mailing list takes posts from its members only.
		/// </summary>
		public static void AddUser(string domain, string login, string password, bool mailingList, double mboxSize, bool closedList)
		{
			Run(layer =>
			{
				layer.UserAdd(domain, login, password, mailingList ? "M" : "U");
				layer.UserVarsSet(domain, login, "MaxMBSize", mboxSize.ToString(CultureInfo.InvariantCulture));
				if (mailingList) layer.UserVarsSet(domain, login, "ClosedML", closedList ? "1" : "0");
			});
		}

		public static void DeleteUser(string domain, string login)
		{
			Run(layer => layer.UserDel(domain, login));
		}

		public static void SetPassword(string domain, string login, string password)
		{
			Run(layer => layer.UserPasswd(domain, login, password));
		}

		private static void Run(Action<XMLayer> command)
		{
			XMLayer layer = XMServer.CreateXMLayer();
			layer.Login();
			try
			{
				command(layer);
			}
			finally
			{
				layer.Logout();
			}
		}
	}
}
