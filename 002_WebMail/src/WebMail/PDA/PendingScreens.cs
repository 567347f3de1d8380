// The frame's compose, contacts, settings and calendar screens are not built yet: their code-behind files
// are left out of the build (WebMail.csproj) and Contacts is missing. These empty controls stand in their
// names so that the frame compiles; each goes when its screen is built.
namespace WebMail.PDA
{
	public class NewMessage : System.Web.UI.UserControl { }

	public class Settings : System.Web.UI.UserControl { }

	public class Contacts : System.Web.UI.UserControl { }
}

namespace Calendar_NET
{
	public class CalEventList : System.Web.UI.UserControl { }

	public class CalEventView : System.Web.UI.UserControl { }
}
