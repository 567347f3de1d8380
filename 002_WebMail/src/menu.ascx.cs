using System;
using System.Web.UI;

/// <summary>
/// The menu of the WebMail plugin's screens (plugins/WebMail/menu.ascx); Screen is the
/// PlugIns_WebMail_main.MailAdmScreen shown.
/// </summary>
public class menu : UserControl
{
	private int _screen;
	public int Screen
	{
		get { return _screen; }
		set { _screen = value; }
	}

	protected string Selected(PlugIns_WebMail_main.MailAdmScreen screen)
	{
		return _screen == (int)screen ? " class=\"wm_selected\"" : string.Empty;
	}
}
