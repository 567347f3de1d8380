/*
 * Highlights one of three system-settings menu entries by swapping the CSS class of its div on
 * page load. The host sets Screen before that: 1 picks the database entry, 2 licensing and 3
 * security.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using WebMail;
using CheckKey;

/// <summary>
///		Summary description for System Settings
/// </summary>
public class SystemMenu : System.Web.UI.UserControl
{
    protected HtmlGenericControl divDatabase;
    protected HtmlGenericControl divLicensing;

    protected HtmlGenericControl divSecurity;

	/// <summary>
	/// Defaults to 1, so the database entry is highlighted unless Screen is set. A value outside 1
	/// to 3 leaves every entry with the plain class.
	/// </summary>
	protected int _selectedScreen = 1;
	public int Screen
	{
		get {return _selectedScreen;}
		set { _selectedScreen = value; }
	}

    protected string defaultSkin = "";

	protected void Page_Load(object sender, System.EventArgs e)
	{
		divDatabase.Attributes["class"] = (_selectedScreen == 1) ? "wm_selected_settings_item" : "wm_settings_item";
        divLicensing.Attributes["class"] = (_selectedScreen == 2) ? "wm_selected_settings_item" : "wm_settings_item";

        divSecurity.Attributes["class"] = (_selectedScreen == 3) ? "wm_selected_settings_item" : "wm_settings_item";
	}
}
