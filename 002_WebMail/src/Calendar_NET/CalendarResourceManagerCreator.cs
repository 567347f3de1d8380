/*
 * Builds a calendar resource manager that reads from the "langs" subfolder of the dataFolderPath
 * app setting, with culture "ru" in place of the invariant default.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Resources;
using System.IO;
using System.Configuration;
using System.Globalization;

namespace Calendar_NET
{
	public class CalendarResourceManagerCreator : System.Web.UI.Control
	{
		public CalendarResourceManager CreateResourceManager()
		{
			CalendarResourceManager result = new CalendarResourceManager(Path.Combine(ConfigurationManager.AppSettings["dataFolderPath"], "langs"));
			result.Culture = new CultureInfo("ru");
			return result;
		}
	}
}
