/*
 * Marks one of two settings menu entries as selected by setting CSS classes from Screen in
 * Page_Load: 1 highlights sync, 2 logging, any other value neither.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using WebMail;

public partial class ServicesMenu : System.Web.UI.UserControl
{
    protected HtmlGenericControl divSync;
    protected HtmlGenericControl divLogging;

    /// <summary>
    /// Defaults to the sync item; Screen must be set before this control's Page_Load runs.
    /// </summary>
    protected int _selectedScreen = 1;

    public int Screen
    {
        get { return _selectedScreen; }
        set { _selectedScreen = value; }
    }

    protected string defaultSkin = "";

    protected void Page_Load(object sender, System.EventArgs e)
    {
        divSync.Attributes["class"] = (_selectedScreen == 1) ? "wm_selected_settings_item" : "wm_settings_item";
        divLogging.Attributes["class"] = (_selectedScreen == 2) ? "wm_selected_settings_item" : "wm_settings_item";
    }
}
