/*
 * Base of an admin panel plugin (plugins/<ID>/main.ascx). The host page asks CanLoadPlugin()
 * before it shows the plugin, adds it to the page and then calls InitPlugin().
 */
using System;
using System.Web.UI;

public class AdminPanelMainPlugin : UserControl
{
	private string _pluginID = string.Empty;

	public string PluginID
	{
		get { return _pluginID; }
	}

	protected void SetPluginID(string pluginID)
	{
		_pluginID = pluginID;
	}

	/// <summary>
	/// A plugin loads only when it says so.
	/// </summary>
	public virtual bool CanLoadPlugin()
	{
		return false;
	}

	public virtual void InitPlugin()
	{
	}
}
