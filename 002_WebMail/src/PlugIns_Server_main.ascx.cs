/*
 * Hosts the server settings section of the admin panel. It decides whether the plugin may load,
 * picks one settings user control from the mode query value, marks the matching menu entry and
 * lets the control fill itself from the server settings. Page_Load must run first, because it sets
 * ctrl, which both InitControl and the save button handler use through the IXMSettingsCtrl
 * interface. Saving builds a settings object, lets the control write its rows into it and persists
 * it, then reports success or the innermost available error message on the page.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using WebMail;
using XMailAdminProxy;

public class PlugIns_Server_main : AdminPanelMainPlugin
{
    /// <summary>
    /// The user control loaded for the current mode, or null when the mode matched none.
    /// SaveSettings and InitControl do nothing with a null control or one that does not implement
    /// IXMSettingsCtrl.
    /// </summary>
    protected Control ctrl = null;
    /// <summary>
    /// Client ID of the loaded control; it stays null when no control was loaded.
    /// </summary>
    public string controlPrefix;

    public bool AdvancedOptions = false;

    protected AdminPanelSettings adminPanelSettings;

    protected PlaceHolder ContentPlaceHolder;
    protected Button VarsSave;
    protected HtmlGenericControl menuSmtp;
    protected HtmlGenericControl menuPop3;
    protected HtmlGenericControl menuImap4;
    protected HtmlGenericControl menuMailDomains;
    protected HtmlGenericControl menuErrors;
    protected HtmlGenericControl menuSpamBlocking;
    protected HtmlGenericControl menuMisc;
    protected HtmlGenericControl menuLogging;
    protected HtmlGenericControl menuAdminOptions;

    /// <summary>
    /// Defaults to Smtp, so an unrecognised mode still highlights the SMTP menu entry even though
    /// no control is loaded.
    /// </summary>
    protected XMailAdmScreen _selectedScreen = XMailAdmScreen.Smtp;

    protected PlugIns_Server_main()
    {
        SetPluginID("Server");
    }
    public override bool CanLoadPlugin()
    {
        // The plugin loads only when the licence check passes or is skipped, and the session also
        // belongs to a super administrator.
        bool bValidationLicenseKey = false;

        //login from WebMailLite, do not need validation
        if (Plugin.IsPluginExist(MapPath("."), "WebMailLite"))
        {
            bValidationLicenseKey = true;
        }
        else
        {
            // Page must be a DefaultPage whose Settings is an AdminPanelSettings; otherwise a cast
            // yields null and this line throws.
            bValidationLicenseKey = AdminPanelUtils.ValidationLicenseKey(((Page as DefaultPage).Settings as AdminPanelSettings).LicenseKey);
        }

        return bValidationLicenseKey && AdminPanelUtils.IsSuperAdmin(Session, (Page as DefaultPage).Settings);
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        adminPanelSettings = (Page as DefaultPage).Settings;


        XMServerSettings xmSettings = new XMServerSettings();
        try
        {
            // A load failure is shown on the page but does not stop the request, so the lookups
            // below run against whatever the object holds.
            xmSettings.LoadSettings();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
        }
        bool ImapSupported = false;
        XMSettingsRow row = xmSettings.GetXMSettingsRow("Imap4_DLL");
        if (row != null)
        {
            // IMAP counts as supported only when Imap4_DLL is exactly 1; a missing row or any
            // other value hides the IMAP menu.
            ImapSupported = (row.Value == "1") ? true : false;
        }

        AdvancedOptions = adminPanelSettings.AdvancedOptions;

        // An empty or missing mode falls back to smtp.
        string mode = (!String.IsNullOrEmpty(Request.QueryString["mode"]) ? Request.QueryString["mode"] : "smtp");
        switch (mode)
        {
            case "smtp":
                _selectedScreen = XMailAdmScreen.Smtp;
                // Controls are added to the placeholder during Load, so they join the control tree
                // before postback events such as VarsSave_Click run.
                ctrl = LoadControl("Controls\\smtp.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "imap4":
                _selectedScreen = XMailAdmScreen.Imap4;
                ctrl = LoadControl("Controls\\imap4.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "pop3":
                _selectedScreen = XMailAdmScreen.Pop3;
                ctrl = LoadControl("Controls\\pop3.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "mdomains":
                _selectedScreen = XMailAdmScreen.MailDomains;
                ctrl = LoadControl("Controls\\mail-domains.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "errors":
                _selectedScreen = XMailAdmScreen.Errors;
                ctrl = LoadControl("Controls\\errors.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "spam":
                _selectedScreen = XMailAdmScreen.SpamBlocking;
                ctrl = LoadControl("Controls\\spam-blocking.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "misc":
                _selectedScreen = XMailAdmScreen.Misc;
                ctrl = LoadControl("Controls\\misc.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "logging":
                _selectedScreen = XMailAdmScreen.Logging;
                ctrl = LoadControl("Controls\\logging.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            case "admin":
                _selectedScreen = XMailAdmScreen.AdminOptions;
                ctrl = LoadControl("Controls\\admin.ascx");
                if (ctrl != null)
                    ContentPlaceHolder.Controls.Add(ctrl);
                break;
            default:
                break;
        }

        //setting selection states
        menuSmtp.Attributes["class"] = (_selectedScreen == XMailAdmScreen.Smtp) ? "wm_selected_settings_item" : "wm_settings_item";
        menuPop3.Attributes["class"] = (_selectedScreen == XMailAdmScreen.Pop3) ? "wm_selected_settings_item" : "wm_settings_item";
        // A hidden menu entry is not rendered, so its class is set only when it is visible.
        menuImap4.Visible = ImapSupported;
        if (ImapSupported)
        {
            menuImap4.Attributes["class"] = (_selectedScreen == XMailAdmScreen.Imap4) ? "wm_selected_settings_item" : "wm_settings_item";
        }
        menuErrors.Attributes["class"] = (_selectedScreen == XMailAdmScreen.Errors) ? "wm_selected_settings_item" : "wm_settings_item";
        menuSpamBlocking.Attributes["class"] = (_selectedScreen == XMailAdmScreen.SpamBlocking) ? "wm_selected_settings_item" : "wm_settings_item";
        // The Misc menu appears only when advanced options are enabled, though mode=misc still
        // loads the misc control through the switch above.
        menuMisc.Visible = AdvancedOptions;
        if (AdvancedOptions)
        {
            menuMisc.Attributes["class"] = (_selectedScreen == XMailAdmScreen.Misc) ? "wm_selected_settings_item" : "wm_settings_item";
        }
        switch (_selectedScreen)
        {
            case XMailAdmScreen.MailDomains:
                menuLogging.Attributes["class"] = "wm_selected_settings_item";
                break;
            default:
                menuMailDomains.Attributes["class"] = "wm_settings_item";
                break;
        }
        // The mail domains entry is always hidden, whatever class the switch above assigned it.
        menuMailDomains.Visible = false;
        // This assignment replaces any class the switch above gave the logging entry, so only the
        // Logging screen marks it selected.
        menuLogging.Attributes["class"] = (_selectedScreen == XMailAdmScreen.Logging) ? "wm_selected_settings_item" : "wm_settings_item";
        menuAdminOptions.Attributes["class"] = (_selectedScreen == XMailAdmScreen.AdminOptions) ? "wm_selected_settings_item" : "wm_settings_item";

        // ClientID is read after the control joins the placeholder, so it reflects the control's
        // place in the page tree.
        if (ctrl != null) controlPrefix = ctrl.ClientID;

        // Fills the loaded control from the server settings on every request, postbacks included.
        InitControl();

    }

    /// <summary>
    /// Screen identifiers are used only in comparisons in this code. Imap4 is 9, out of declaration
    /// order, so the numbers do not follow the menu sequence.
    /// </summary>
    public enum XMailAdmScreen
    {
        Smtp = 1,
        Pop3 = 2,
        Imap4 = 9,
        MailDomains = 3,
        Errors = 4,
        SpamBlocking = 5,
        Misc = 6,
        Logging = 7,
        AdminOptions = 8
    }

    protected void VarsSave_Click(object sender, EventArgs e)
    {
        SaveSettings();
    }

    /// <summary>
    /// The control writes its rows into a fresh settings object passed by ref, and only then is the
    /// object persisted. A control that throws therefore stops the save before SaveSettings is
    /// called on the object.
    /// </summary>
    protected void SaveSettings()
    {
        try
        {
            XMServerSettings xmSettings = XMServerSettings.CreateXMServerSettings();
            // A control that does not implement IXMSettingsCtrl is skipped silently and no success
            // message is shown.
            if (ctrl is IXMSettingsCtrl)
            {
                IXMSettingsCtrl xm_ctrl = ctrl as IXMSettingsCtrl;
                xm_ctrl.SaveSettings(ref xmSettings);
                xmSettings.SaveSettings();
                AdminPanelUtils.SetPageReportMessage(this.Page, "Update successful!");
            }
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Update unsuccessful!: " +
                ((e.InnerException != null) ? e.InnerException.Message : e.Message));
        }
    }

    /// <summary>
    /// Loads the settings and hands them to the control. Errors are logged and shown on the page,
    /// which can leave the control at its markup defaults or only partly filled.
    /// </summary>
    protected void InitControl()
    {
        try
        {
            XMServerSettings xmSettings = XMServerSettings.CreateXMServerSettings();

            if (ctrl is IXMSettingsCtrl)
            {
                IXMSettingsCtrl xm_ctrl = ctrl as IXMSettingsCtrl;
                xm_ctrl.InitControl(xmSettings);
            }
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            AdminPanelUtils.SetPageErrorMessage(this.Page, (e.InnerException != null) ?
                e.InnerException.Message : e.Message);
        }
    }
}
