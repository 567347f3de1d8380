/*
 * Shows and edits how the login form behaves, either for the whole service or for one domain.
 * `_filter` selects the target: 0 means the global `WebmailSettings`, and any other value is a
 * domain id. `Page_Load` sets `_filter` from the query string or session on every request. On the
 * first request it calls `InitData`, which fills the radio buttons, select, text box and
 * checkboxes from the chosen source. On postback the Web Forms runtime runs `Page_Load` before the
 * click handlers, so `SaveButton_Click` and `ResetButton_Click` see the right `_filter`. Save
 * turns the controls back into one `LoginMode` plus four values, and Reset copies the global
 * values onto the domain and reloads the controls.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Linq;
using WebMail;

/// <summary>
/// User control for the login settings section; its server controls come from the markup and are
/// bound to the protected fields below by name.
/// </summary>
public class login_settings : System.Web.UI.UserControl
{
    /// <summary>
    /// Holds this control's `ClientID`; it is reset on every load and only assigned here.
    /// </summary>
    public string clientPrefix;
    /// <summary>
    /// 0 selects global settings, anything else is passed to `Domain.GetDomain` as a domain id. It
    /// must be set again on every request, because page fields are not kept between requests.
    /// </summary>
    protected int _filter = 0;
    /// <summary>
    /// The three radio buttons choose a family of `LoginMode` values: standard, hidden login field,
    /// or hidden email field.
    /// </summary>
    protected HtmlInputRadioButton standartLoginRadio;
    protected HtmlInputRadioButton hideLoginRadio;
    /// <summary>
    /// Index 0 means the login is the email and index 1 means the login is the account; it only
    /// matters when `hideLoginRadio` is checked.
    /// </summary>
    protected HtmlSelect hideLoginSelect;
    protected HtmlInputRadioButton hideEmailRadio;
    protected HtmlInputText txtUseDomain;
    /// <summary>
    /// These two checkboxes refine the hidden-email family, and the two together give four modes.
    /// </summary>
    protected HtmlInputCheckBox intDisplayDomainAfterLoginField;
    protected HtmlInputCheckBox intLoginAsConcatination;
    protected HtmlInputCheckBox intAllowLangOnLogin;
    protected HtmlInputCheckBox intAllowAdvancedLogin;
    protected HtmlInputCheckBox intAutomaticCorrectLogin;
    protected Button SaveButton;
    protected Button ResetButton;
    protected void Page_Load(object sender, EventArgs e)
    {
        clientPrefix = ClientID;

        // A filter in the query string takes priority over the one remembered in the session.
        if (Request.QueryString["filter"] != null)
        {
            // Text that is not a number, such as "abc", falls back to 0, so the global settings
            // are shown.
            if (!Int32.TryParse(Request.QueryString["filter"], out _filter))
            {
                _filter = 0;
            }
        }
        else
        {
            // With no query value, the last filter stored in the session is reused, or 0 if none
            // was stored yet.
            _filter = AdminPanelUtils.LoadState("domain_filter", this.Page.Session) != null?int.Parse(AdminPanelUtils.LoadState("domain_filter", this.Page.Session).ToString()):0;
        }
        // Storing the filter back lets later requests without a query string, such as postbacks,
        // keep editing the same domain.
        AdminPanelUtils.SaveState("domain_filter", _filter, this.Page.Session);
        if (_filter == 0)
        {
            // Reset copies global values onto a domain, so it is hidden while the global settings
            // themselves are shown.
            ResetButton.Visible = false;
        }
        // Controls are filled only on the first request, so on postback the values the user posted
        // stay in place for the click handlers to read.
        if (!this.Page.IsPostBack)
        {
            InitData();
        }
        else Trace.Write("Login settings is postback");
    }
    protected void InitData()
    {

            // Settings are read again from the data folder each time, not taken from application
            // state.
            WebMail.WebmailSettings settings = new WebMail.WebmailSettings().CreateInstance(AdminPanelUtils.GetWebMailDataFolder());
            if (_filter == 0)
            {
                // This switch only ever sets controls to checked and never unchecks any.
                // Hidden-email modes check `hideEmailRadio` plus the matching refinement
                // checkboxes, and hidden-login modes choose the select index.
                switch (settings.HideLoginMode)
                {
                    case WebMail.LoginMode.Default:
                        standartLoginRadio.Checked = true;
                        break;
                    case WebMail.LoginMode.HideLoginFieldLoginIsEmail:
                        hideLoginRadio.Checked = true;
                        this.hideLoginSelect.SelectedIndex = 0;
                        break;
                    case WebMail.LoginMode.HideLoginFieldLoginIsAccount:
                        hideLoginRadio.Checked = true;
                        this.hideLoginSelect.SelectedIndex = 1;
                        break;
                    case WebMail.LoginMode.HideEmailField:
                        hideEmailRadio.Checked = true;
                        break;
                    case WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLogin:
                        hideEmailRadio.Checked = true;
                        this.intDisplayDomainAfterLoginField.Checked = true;
                        break;
                    case WebMail.LoginMode.HideEmailFieldLoginIsLoginAndDomain:
                        hideEmailRadio.Checked = true;
                        this.intLoginAsConcatination.Checked = true;
                        break;
                    case WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLoginAndLoginIsLoginAndDomain:
                        hideEmailRadio.Checked = true;
                        this.intDisplayDomainAfterLoginField.Checked = true;
                        this.intLoginAsConcatination.Checked = true;
                        break;
                    // Any `LoginMode` not listed is shown as the standard login.
                    default:
                        standartLoginRadio.Checked = true;
                        break;
                }
                txtUseDomain.Value = settings.DefaultDomainOptional;
                intAllowAdvancedLogin.Checked = settings.AllowAdvancedLogin;
                intAutomaticCorrectLogin.Checked = settings.AutomaticCorrectLoginSettings;
                intAllowLangOnLogin.Checked = settings.AllowLanguageOnLogin;
            }
            else
            {
                WebMail.Domain domain = null;
                // If the domain cannot be loaded, the page shows the exception message, the error
                // is logged, and the controls keep their current values.
                try
                {
                    domain = WebMail.Domain.GetDomain(_filter);
                }
                catch (Exception ex)
                {
                    AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
                    WebMail.Log.WriteException(ex);
                }
                if (domain != null)
                {
                // Same mapping as the global branch, but read from the domain record.
                switch (domain.Hide_login_mode)
                {
                    case WebMail.LoginMode.Default:
                        standartLoginRadio.Checked = true;
                        break;
                    case WebMail.LoginMode.HideLoginFieldLoginIsEmail:
                        hideLoginRadio.Checked = true;
                        this.hideLoginSelect.SelectedIndex = 0;
                        break;
                    case WebMail.LoginMode.HideLoginFieldLoginIsAccount:
                        hideLoginRadio.Checked = true;
                        this.hideLoginSelect.SelectedIndex = 1;
                        break;
                    case WebMail.LoginMode.HideEmailField:
                        hideEmailRadio.Checked = true;
                        break;
                    case WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLogin:
                        hideEmailRadio.Checked = true;
                        this.intDisplayDomainAfterLoginField.Checked = true;
                        break;
                    case WebMail.LoginMode.HideEmailFieldLoginIsLoginAndDomain:
                        hideEmailRadio.Checked = true;
                        this.intLoginAsConcatination.Checked = true;
                        break;
                    case WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLoginAndLoginIsLoginAndDomain:
                        hideEmailRadio.Checked = true;
                        this.intDisplayDomainAfterLoginField.Checked = true;
                        this.intLoginAsConcatination.Checked = true;
                        break;
                    default:
                        standartLoginRadio.Checked = true;
                        break;
                }
                txtUseDomain.Value = domain.Domain_to_use;
                intAllowAdvancedLogin.Checked = domain.Allow_advanced_login;
                intAutomaticCorrectLogin.Checked = domain.Allow_auto_detect_and_correct;
                intAllowLangOnLogin.Checked = domain.Allow_choosing_lang;
                }
            }
        
    }
    protected override void OnInit(EventArgs e)
    {
        //
        // CODEGEN: This call is required by the ASP.NET Web Form Designer.
        //
        InitializeComponent();
        base.OnInit(e);
    }
    /// <summary>
    ///		Required method for Designer support - do not modify
    ///		the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {

    }
    /// <summary>
    /// Writes the posted control values to the target chosen by `_filter`: the global settings file
    /// or the domain record.
    /// </summary>
    protected void SaveButton_Click(object sender, EventArgs e)
    {
        try
        {
            if (_filter == 0)
            {
                WebMail.WebmailSettings settings = new WebMail.WebmailSettings().CreateInstance(AdminPanelUtils.GetWebMailDataFolder());
                // The order of the tests sets the priority: standard, then hidden login, then the
                // hidden-email family. The hidden-email branches run whenever neither of the first
                // two radios is checked. Example: both checkboxes checked gives the combined mode,
                // only the domain checkbox gives `HideEmailFieldDisplayDomainAfterLogin`, and
                // neither gives plain `HideEmailField`.
                if (standartLoginRadio.Checked == true)
                    settings.HideLoginMode = WebMail.LoginMode.Default;
                else if (hideLoginRadio.Checked == true)
                {
                    if (this.hideLoginSelect.SelectedIndex == 0)
                        settings.HideLoginMode = WebMail.LoginMode.HideLoginFieldLoginIsEmail;
                    else settings.HideLoginMode = WebMail.LoginMode.HideLoginFieldLoginIsAccount;
                }
                else if (intDisplayDomainAfterLoginField.Checked == true && this.intLoginAsConcatination.Checked == true)
                {
                    settings.HideLoginMode = WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLoginAndLoginIsLoginAndDomain;
                }
                else if (intDisplayDomainAfterLoginField.Checked == true)
                {
                    settings.HideLoginMode = WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLogin;
                }
                else if (intLoginAsConcatination.Checked == true)
                    settings.HideLoginMode = WebMail.LoginMode.HideEmailFieldLoginIsLoginAndDomain;
                else settings.HideLoginMode = WebMail.LoginMode.HideEmailField;
                // The default-domain text is stored as typed, with no check on its content.
                settings.DefaultDomainOptional = txtUseDomain.Value;
                settings.AllowAdvancedLogin = intAllowAdvancedLogin.Checked;
                settings.AutomaticCorrectLoginSettings = intAutomaticCorrectLogin.Checked;
                settings.AllowLanguageOnLogin = intAllowLangOnLogin.Checked;
                // Saved to the same data folder it was loaded from.
                settings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());
                // Removes the application-state entry under "webmail_settings" after saving, so
                // any copy kept there is discarded.
                Context.Application.Remove("webmail_settings");
            }
            else
            {
                WebMail.Domain domain = null;
                try
                {
                    // A failed domain load is reported here, and the save of the domain is then
                    // skipped.
                    domain = WebMail.Domain.GetDomain(_filter);
                }
                catch (Exception ex)
                {
                    AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
                    WebMail.Log.WriteException(ex);
                }
                if (domain != null)
                {
                    // Same priority order as the global branch above, applied to the domain's
                    // fields.
                    if (standartLoginRadio.Checked == true)
                        domain.Hide_login_mode = WebMail.LoginMode.Default;
                    else if (hideLoginRadio.Checked == true)
                    {
                        if (this.hideLoginSelect.SelectedIndex == 0)
                            domain.Hide_login_mode = WebMail.LoginMode.HideLoginFieldLoginIsEmail;
                        else domain.Hide_login_mode = WebMail.LoginMode.HideLoginFieldLoginIsAccount;
                    }
                    else if (intDisplayDomainAfterLoginField.Checked == true && this.intLoginAsConcatination.Checked == true)
                    {
                        domain.Hide_login_mode = WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLoginAndLoginIsLoginAndDomain;
                    }
                    else if (intDisplayDomainAfterLoginField.Checked == true)
                    {
                        domain.Hide_login_mode = WebMail.LoginMode.HideEmailFieldDisplayDomainAfterLogin;
                    }
                    else if (intLoginAsConcatination.Checked == true)
                        domain.Hide_login_mode = WebMail.LoginMode.HideEmailFieldLoginIsLoginAndDomain;
                    else domain.Hide_login_mode = WebMail.LoginMode.HideEmailField;
                    domain.Domain_to_use = txtUseDomain.Value;
                    domain.Allow_advanced_login = intAllowAdvancedLogin.Checked;
                    domain.Allow_auto_detect_and_correct = intAutomaticCorrectLogin.Checked;
                    domain.Allow_choosing_lang = intAllowLangOnLogin.Checked;
                    // Writes the changed fields of the domain record.
                    domain.Save();
                }
            }
            AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!");
        }
    }
    /// <summary>
    /// Overwrites the selected domain's login settings with the current global values and then
    /// shows them. The button is reachable only when `_filter` is not 0.
    /// </summary>
    protected void ResetButton_Click(object sender, EventArgs e)
    {
        try
        {
            // Global settings are loaded first because they supply the values copied below.
            WebMail.WebmailSettings settings = new WebMail.WebmailSettings().CreateInstance(AdminPanelUtils.GetWebMailDataFolder());
            WebMail.Domain domain = null;
            try
            {
                domain = WebMail.Domain.GetDomain(_filter);
            }
            catch (Exception ex)
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
                WebMail.Log.WriteException(ex);
            }
            if (domain != null)
            {
                // Copies the same five values that Save writes, one to one, so the domain matches
                // the global configuration.
                domain.Hide_login_mode = settings.HideLoginMode;
                domain.Domain_to_use = settings.DefaultDomainOptional;
                domain.Allow_advanced_login = settings.AllowAdvancedLogin;
                domain.Allow_auto_detect_and_correct = settings.AutomaticCorrectLoginSettings;
                domain.Allow_choosing_lang = settings.AllowLanguageOnLogin;
                domain.Save();
                // Refreshes the controls from the saved domain record so the page shows the values
                // just copied; the posted choices are cleared first, as InitData only checks.
                standartLoginRadio.Checked = hideLoginRadio.Checked = hideEmailRadio.Checked = intDisplayDomainAfterLoginField.Checked = intLoginAsConcatination.Checked = false;
                this.InitData();
            }
            AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");
        }
        catch (Exception ex)
        {
            // A failure while loading the settings or saving the domain is logged and reported as
            // an unsuccessful save.
            WebMail.Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!");
        }
    }
}
