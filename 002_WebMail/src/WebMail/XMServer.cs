using System.IO;
using System.Web;
using System.Web.SessionState;
using XMailAdminProxy;

namespace WebMail
{
	/// <summary>
	/// The mail server's control interface. Its control account is the admin logged in (the session's
	/// AUTH and Password); the server is the one of the configuration folder that the settings name.
	/// </summary>
	public class XMServer
	{
		public static XMLayer CreateXMLayer()
		{
			HttpSessionState session = HttpContext.Current.Session;
			string dataFolder = Utils.GetDataFolderPath();
			string configFolder = Path.Combine(dataFolder, new Settings().CreateInstance(dataFolder).Common.XMailConfigFolder);
			return new XMLayer(configFolder, session["AUTH"] as string, session["Password"] as string);
		}
	}
}
