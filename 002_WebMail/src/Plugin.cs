/*
 * Whether an admin panel plugin is there: a plugin is a folder of the admin panel's plugins folder.
 */
using System;
using System.IO;

namespace WebMail
{
	public class Plugin
	{
		/// <summary>
		/// Looks for the plugin beside the folder of the plugin that asks (its MapPath(".")).
		/// </summary>
		public static bool IsPluginExist(string pluginFolder, string pluginName)
		{
			string pluginsFolder = Path.GetDirectoryName(pluginFolder.TrimEnd('/', '\\'));
			return Directory.Exists(Path.Combine(pluginsFolder, pluginName));
		}

		public static bool IsPluginExist(string pluginName, AdminPanelSettings settings)
		{
			string pluginsFolder = Path.Combine(Path.Combine(AdminPanelUtils.GetWebMailFolder(), "adminpanel"), "plugins");
			return Directory.Exists(Path.Combine(pluginsFolder, pluginName));
		}
	}
}
