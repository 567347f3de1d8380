/*
 * Hosts the WebMail section of the admin panel. It first decides whether the section may appear at
 * all, then on each request loads one settings user control, chosen by the "mode" query value,
 * into a placeholder. At the same time the menu control's Screen is set from MailAdmScreen, so the
 * highlighted menu entry and the loaded control stay paired. Access needs super-admin rights plus
 * either an installed WebMailLite plugin or a valid license key.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.SessionState;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml.Serialization;
using WebMail;

public class PlugIns_WebMail_main : AdminPanelMainPlugin
{
    /// <summary>
    /// Numbering starts at 0 and rises by one in declaration order, so inserting or reordering
    /// members changes the integers stored in MenuID.Screen. Login, UserManagement and UserDetails
    /// are never chosen in this class.
    /// </summary>
    public enum MailAdmScreen
    {
        Login = 0,
        DatabaseSettings,
        UserManagement,
        WebMailSettings,
        InterfaceSettings,
        LoginSettings,
        DebugSettings,
        UserDetails,
        MailServer,
        CalendarSettings,
        AddressBookSettings
    }

    /// <summary>
    /// Page controls declaration
    /// </summary>
    protected System.Web.UI.WebControls.PlaceHolder ContentPlaceHolder;
    /// <summary>
    /// Menu control whose Screen receives a MailAdmScreen value cast to int before the content
    /// control is loaded.
    /// </summary>
    protected menu MenuID;

	protected PlugIns_WebMail_main()
	{
        // Registers the identifier "WebMail" with the plugin base class at construction.
        SetPluginID("WebMail");
	}

    /// <summary>
    /// If the WebMailLite plugin is present, the license check is skipped; otherwise the license
    /// key from the hosting DefaultPage settings must validate. In both cases the session must also
    /// belong to a super administrator, so a valid license alone is not enough.
    /// </summary>
    public override bool CanLoadPlugin()
    {
        bool CanShow = false;

        if (Plugin.IsPluginExist(MapPath("."), "WebMailLite"))
        {
            CanShow = true;
        }
        else
        {
            CanShow = AdminPanelUtils.ValidationLicenseKey((this.Page as DefaultPage).Settings.LicenseKey);
        }

        return CanShow && AdminPanelUtils.IsSuperAdmin(this.Session, (this.Page as DefaultPage).Settings);

    }

    protected void Page_Load(object sender, System.EventArgs e)
    {
        // A missing or empty mode falls back to "webmail", so a bare URL opens the WebMail
        // settings. A mode matching no case below leaves the placeholder empty and the menu screen
        // unset.
        string szMode = !String.IsNullOrEmpty(Request.QueryString["mode"]) ? Request.QueryString["mode"] : "webmail";

        // This runs on every request, postbacks included, because a dynamically loaded control
        // must be re-added each time with the same ID for its posted values and button events to
        // reach it. Each case has its own braces, which lets the branches reuse the local name
        // sett.
        switch (szMode)
        {
            case "db":
                MenuID.Screen = (int)MailAdmScreen.DatabaseSettings;
                {
                    database_settings sett = (database_settings)LoadControl("Controls\\database.ascx");
                    if (sett != null)
                    {
                        sett.ID = "dbSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
            case "webmail":
                MenuID.Screen = (int)MailAdmScreen.WebMailSettings;
                {
                    webmail_settings sett = (webmail_settings)LoadControl("Controls\\webmail.ascx");
                    if (sett != null)
                    {
                        sett.ID = "wmSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
            case "interface":
                MenuID.Screen = (int)MailAdmScreen.InterfaceSettings;
                {
                    interface_settings sett = (interface_settings)LoadControl("Controls\\interface.ascx");
                    if (sett != null)
                    {
                        sett.ID = "ifcSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
            case "login":
                MenuID.Screen = (int)MailAdmScreen.LoginSettings;
                {
                    login_settings settings = (login_settings)LoadControl("Controls\\login.ascx");
                    if (settings != null)
                    {
                        settings.ID = "lgnSettingsID";
                        ContentPlaceHolder.Controls.Add(settings);
                    }
                }
                break;
            case "calendar":
                MenuID.Screen = (int)MailAdmScreen.CalendarSettings;
                {
                    calendar_settings sett = (calendar_settings)LoadControl("Controls\\calendar.ascx");
                    if (sett != null)
                    {
                        sett.ID = "cldrSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
            case "debug":
                MenuID.Screen = (int)MailAdmScreen.DebugSettings;
                {
                    debug_settings sett = (debug_settings)LoadControl("Controls\\debug.ascx");
                    if (sett != null)
                    {
                        sett.ID = "dbgSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
            case "integration":
                MenuID.Screen = (int)MailAdmScreen.MailServer;
                {
                    server_integration sett = (server_integration)LoadControl("Controls\\server-integration.ascx");
                    if (sett != null)
                    {
                        sett.ID = "inegrSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
            
             case "addrbook":
                MenuID.Screen = (int)MailAdmScreen.AddressBookSettings;
                {
                    address_book_settings sett = (address_book_settings)LoadControl("Controls\\address-book.ascx");
                    if (sett != null)
                    {
                        sett.ID = "addrBookSettingsID";
                        ContentPlaceHolder.Controls.Add(sett);
                    }
                }
                break;
        }
    }

}
