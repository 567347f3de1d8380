/*
 * Helpers of the admin panel: its folders.
 */
using System.IO;

namespace WebMail
{
	public class AdminPanelUtils
	{
		/// <summary>The admin panel's own data folder, inside the web mail's.</summary>
		public static string GetAdminPanelDataFolderPath()
		{
			return Path.Combine(Utils.GetDataFolderPath(), "adminpanel");
		}
	}
}
