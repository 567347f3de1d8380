/*
 * Edits WebMail configuration either globally or for a single domain, choosing between them by a
 * domain filter taken from the query string or the session. Page_Load resolves the filter, stores
 * it back in the session, hides the rows that do not apply, and fills the form through InitData
 * only on the first request. SaveButton_Click writes the posted form to the global settings file
 * or to the selected Domain record, turning kilobyte fields back into bytes. ResetButton_Click,
 * shown only in domain mode, copies the global values over the domain and reloads the form.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Globalization;
using System.Xml.Serialization;
using WebMail;

public class webmail_settings : System.Web.UI.UserControl
{
    /// <summary>
    /// Domain identifier being edited; 0 selects the global settings. It is set in Page_Load, which
    /// ASP.NET runs before button click handlers, so the handlers see the same value.
    /// </summary>
    protected int _filter;

    /// <summary>
    /// Page_Load hides rows by adding the wm_hide class: the default description row in domain
    /// mode, and the description and URL rows in global mode.
    /// </summary>
    protected System.Web.UI.HtmlControls.HtmlTableRow trDefDescription;
    protected System.Web.UI.HtmlControls.HtmlTableRow trDescription;
    protected System.Web.UI.HtmlControls.HtmlTableRow trUrl;
    protected System.Web.UI.HtmlControls.HtmlInputText txtUrl;
    protected System.Web.UI.HtmlControls.HtmlInputText txtSiteName;
    protected System.Web.UI.HtmlControls.HtmlInputText txtIncomingMail;
    protected System.Web.UI.HtmlControls.HtmlInputText intIncomingMailPort;
    /// <summary>
    /// Option order and values in the markup must match the code: InitData selects index 0, 1 or 2
    /// for Pop3, Imap4 and WMServer, while saving reads the option values pop3, imap4 and xmail.
    /// </summary>
    protected System.Web.UI.HtmlControls.HtmlSelect intIncomingMailProtocol;
    protected System.Web.UI.HtmlControls.HtmlInputText txtOutgoingMail;
    protected System.Web.UI.HtmlControls.HtmlInputText intOutgoingMailPort;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intReqSmtpAuthentication;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowDirectMode;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intDirectModeIsDefault;
    /// <summary>
    /// Shown in kilobytes while the settings hold bytes; intMailboxSizeLimit works the same way.
    /// </summary>
    protected System.Web.UI.HtmlControls.HtmlInputText intAttachmentSizeLimit;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intEnableAttachmentSizeLimit;
    protected System.Web.UI.HtmlControls.HtmlInputText intMailboxSizeLimit;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intEnableMailboxSizeLimit;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intTakeImapQuota;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowUsersChangeEmailSettings;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowNewUsersRegister;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowUsersAddNewAccounts;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowUsersChangeAccountsDef;
    /// <summary>
    /// Option values are parsed as integers on save, and InitData selects an option by setting
    /// Value to the stored number as text.
    /// </summary>
    protected System.Web.UI.HtmlControls.HtmlSelect txtDefaultUserCharset;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowUsersChangeCharset;
    /// <summary>
    /// The list position itself is stored as the default time zone, so the option order in the
    /// markup carries meaning.
    /// </summary>
    protected System.Web.UI.HtmlControls.HtmlSelect txtDefaultTimeZone;
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intAllowUsersChangeTimeOffset;
    protected System.Web.UI.WebControls.Button SaveButton;
    protected System.Web.UI.WebControls.Button ResetButton;

    protected void Page_Load(object sender, System.EventArgs e)
    {
        // A filter value that is present is used even if it does not parse; for example,
        // filter=abc gives 0, the global settings.
        if (Request.QueryString["filter"] != null)
        {
            if (!Int32.TryParse(Request.QueryString["filter"], out _filter))
            {
                _filter = 0;
            }
        }
        else
        {
            // Without a query value, the last filter saved in the session is reused, so follow-up
            // posts keep editing the same domain. When nothing is stored, the filter is 0.
            _filter = AdminPanelUtils.LoadState("domain_filter", this.Page.Session) != null ? int.Parse(AdminPanelUtils.LoadState("domain_filter", this.Page.Session).ToString()) : 0;
        }

        // Stored on every load so that a later request without a filter parameter resumes on the
        // same target.
        AdminPanelUtils.SaveState("domain_filter", _filter, this.Page.Session);

        // The URL field and the reset button only apply to a domain, so global mode hides them
        // along with their rows.
        if (_filter == 0)
        {
            txtUrl.Visible = false;
            ResetButton.Visible = false;
            trDescription.Attributes["class"] = "wm_hide";
            trUrl.Attributes["class"] = "wm_hide";
        }
        else
        {
            trDefDescription.Attributes["class"] = "wm_hide";
        }

        // Filling only on the first load keeps the posted values intact. Refilling on postback
        // would overwrite the admin's edits before SaveButton_Click reads them.
        if (!Page.IsPostBack)
        {
            InitData();
        }
    }
    /// <summary>
    /// Copies stored values into the controls: from the settings in the WebMail data folder when
    /// the filter is 0, and from the matching Domain otherwise.
    /// </summary>
    protected void InitData()
    {
        // Read fresh from the data folder on each call rather than kept in a field.
        WebMail.WebmailSettings Settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());

        if (_filter == 0)
        {
            /// <summary>
            /// Here will be the initialization of the global settings
            /// </summary>

            txtSiteName.Value = Settings.SiteName;

            txtIncomingMail.Value = Settings.IncomingMailServer;
            intIncomingMailPort.Value =
                Settings.IncomingMailPort.ToString(CultureInfo.InvariantCulture);
            // A protocol outside these three leaves the list at its markup default.
            if (Settings.IncomingMailProtocol == IncomingMailProtocol.Pop3)
            { intIncomingMailProtocol.SelectedIndex = 0; }
            else if (Settings.IncomingMailProtocol == IncomingMailProtocol.Imap4)
            { intIncomingMailProtocol.SelectedIndex = 1; }
            else if (Settings.IncomingMailProtocol == IncomingMailProtocol.WMServer)
            { intIncomingMailProtocol.SelectedIndex = 2; }

            txtOutgoingMail.Value = Settings.OutgoingMailServer;
            intOutgoingMailPort.Value =
                Settings.OutgoingMailPort.ToString(CultureInfo.InvariantCulture);
            intReqSmtpAuthentication.Checked = Settings.ReqSmtpAuth;
            intAllowDirectMode.Checked = Settings.AllowDirectMode;
            intDirectModeIsDefault.Checked = Settings.DirectModeIsDefault;

            // Bytes are divided by 1024 before the cast, so the field shows kilobytes; for
            // example, a stored 2097152 appears as 2048.
            intAttachmentSizeLimit.Value =
                Math.Round((double)(Settings.AttachmentSizeLimit / 1024)).
                ToString(CultureInfo.InvariantCulture);
            intEnableAttachmentSizeLimit.Checked =
                Settings.EnableAttachmentSizeLimit;

            intMailboxSizeLimit.Value =
                Math.Round((double)(Settings.MailboxSizeLimit / 1024)).
                ToString(CultureInfo.InvariantCulture);
            intEnableMailboxSizeLimit.Checked =
                Settings.EnableMailboxSizeLimit;

            intAllowUsersChangeEmailSettings.Checked =
                Settings.AllowUsersChangeEmailSettings;
            intAllowNewUsersRegister.Checked = Settings.AllowNewUsersRegister;
            intAllowUsersAddNewAccounts.Checked =
                Settings.AllowUsersAddNewAccounts;
            intAllowUsersChangeAccountsDef.Checked =
                Settings.AllowUsersChangeAccountsDef;

            // The stored number's text must equal an option value for the select to pick it.
            txtDefaultUserCharset.Value = Settings.DefaultUserCharset.ToString();
            intAllowUsersChangeCharset.Checked =
                Settings.AllowUsersChangeCharset;

            // An index past the end of the list is ignored and the markup default stays selected;
            // for example, a stored 40 with 30 options.
            if (Settings.DefaultTimeZone < txtDefaultTimeZone.Items.Count)
            {
                txtDefaultTimeZone.SelectedIndex = Settings.DefaultTimeZone;
            }
            intAllowUsersChangeTimeOffset.Checked =
                Settings.AllowUsersChangeTimeZone;

            intTakeImapQuota.Checked =
                Settings.TakeImapQuota;
        }
        else 
        {
            /// <summary>
            /// Here will be the initialization of the filter settings
            /// </summary>
            Domain domain = null;

            // When the lookup throws, the error is shown and logged, and the form keeps its markup
            // defaults.
            try
            {
                domain = Domain.GetDomain(_filter);
            }
            catch (Exception ex)
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
                Log.WriteException(ex);
            }

            if (domain != null)
            {
                // The domain branch mirrors the global one field by field, but the property names
                // differ. For example, Allow_auto_reg_on_login feeds the register box, and the
                // same pairing must hold in the save branch and in ResetButton_Click.
                txtUrl.Value = domain.Url;

                txtSiteName.Value = domain.Site_name;

                txtIncomingMail.Value = domain.Settings_mail_inc_host;
                intIncomingMailPort.Value =
                    domain.Settings_mail_inc_port.ToString(CultureInfo.InvariantCulture);
                if (domain.Settings_mail_protocol == IncomingMailProtocol.Pop3)
                { intIncomingMailProtocol.SelectedIndex = 0; }
                else if (domain.Settings_mail_protocol == IncomingMailProtocol.Imap4)
                { intIncomingMailProtocol.SelectedIndex = 1; }
                else if (domain.Settings_mail_protocol == IncomingMailProtocol.WMServer)
                { intIncomingMailProtocol.SelectedIndex = 2; }

                txtOutgoingMail.Value = domain.Settings_mail_out_host;
                intOutgoingMailPort.Value =
                    domain.Settings_mail_out_port.ToString(CultureInfo.InvariantCulture);
                intReqSmtpAuthentication.Checked = domain.Settings_mail_out_auth;
                intAllowDirectMode.Checked = domain.Allow_direct_mode;
                intDirectModeIsDefault.Checked = domain.Direct_mode_id_def;

                // Same kilobyte conversion as the global branch: a stored 1048576 shows as 1024.
                intAttachmentSizeLimit.Value =
                    Math.Round((double)(domain.Attachment_size_limit / 1024)).
                    ToString(CultureInfo.InvariantCulture);
                intEnableAttachmentSizeLimit.Checked =
                    domain.Allow_attachment_limit;

                intMailboxSizeLimit.Value =
                    Math.Round((double)(domain.Mailbox_size_limit / 1024)).
                    ToString(CultureInfo.InvariantCulture);
                intEnableMailboxSizeLimit.Checked =
                    domain.Allow_mailbox_limit;

                intAllowUsersChangeEmailSettings.Checked =
                    domain.Allow_new_users_change_settings;
                intAllowNewUsersRegister.Checked = domain.Allow_auto_reg_on_login;
                intAllowUsersAddNewAccounts.Checked =
                    domain.Allow_users_add_accounts;
                intAllowUsersChangeAccountsDef.Checked =
                    domain.Allow_users_change_account_def;

                txtDefaultUserCharset.Value = domain.Def_user_charset.ToString();
                intAllowUsersChangeCharset.Checked =
                    domain.Allow_users_change_charset;

                if (domain.Def_user_timezone < txtDefaultTimeZone.Items.Count)
                {
                    txtDefaultTimeZone.SelectedIndex = domain.Def_user_timezone;
                }
                intAllowUsersChangeTimeOffset.Checked =
                    domain.Allow_users_change_timezone;

                intTakeImapQuota.Checked =
                    domain.Take_quota;
            }
        }
    }

    override protected void OnInit(EventArgs e)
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
    /// Uses _filter from Page_Load to pick the target. Each numeric field is parsed in its own try
    /// block, so a bad entry is logged and its message reported, that setting keeps its loaded
    /// value, and the remaining fields are still applied and saved.
    /// </summary>
    protected void SaveButton_Click(object sender, System.EventArgs e)
    {
        try
        {
            if (_filter == 0)
            {
                // Loads the current file first, so settings not on this form keep their stored
                // values when the object is written back.
                WebMail.WebmailSettings Settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());

                Settings.SiteName = txtSiteName.Value;

                Settings.IncomingMailServer = txtIncomingMail.Value;

                try
                {
                    Settings.IncomingMailPort =
                    Int32.Parse(intIncomingMailPort.Value, CultureInfo.InvariantCulture);
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }

                // An unrecognised option value leaves the stored protocol unchanged.
                switch (intIncomingMailProtocol.Value.ToLower(CultureInfo.InvariantCulture))
                {
                    case "pop3":
                        Settings.IncomingMailProtocol =
                            IncomingMailProtocol.Pop3;
                        break;
                    case "imap4":
                        Settings.IncomingMailProtocol =
                            IncomingMailProtocol.Imap4;
                        break;
                    case "xmail":
                        Settings.IncomingMailProtocol =
                            IncomingMailProtocol.WMServer;
                        break;
                }

                Settings.OutgoingMailServer = txtOutgoingMail.Value;

                try
                {
                    Settings.OutgoingMailPort =
                        Int32.Parse(intOutgoingMailPort.Value, CultureInfo.InvariantCulture);
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }

                Settings.ReqSmtpAuth = intReqSmtpAuthentication.Checked;
                Settings.AllowDirectMode = intAllowDirectMode.Checked;
                Settings.DirectModeIsDefault = intDirectModeIsDefault.Checked;

                try
                {
                    // Kilobytes back to bytes: entering 500 stores 512000, which InitData shows
                    // again as 500.
                    Settings.AttachmentSizeLimit =
                        Int64.Parse(intAttachmentSizeLimit.Value, CultureInfo.InvariantCulture) * 1024;
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }
                Settings.EnableAttachmentSizeLimit =
                    intEnableAttachmentSizeLimit.Checked;

                try
                {
                    Settings.MailboxSizeLimit =
                        Int64.Parse(intMailboxSizeLimit.Value, CultureInfo.InvariantCulture) * 1024;
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }
                Settings.EnableMailboxSizeLimit =
                    intEnableMailboxSizeLimit.Checked;

                Settings.AllowUsersChangeEmailSettings =
                    intAllowUsersChangeEmailSettings.Checked;
                Settings.AllowNewUsersRegister = intAllowNewUsersRegister.Checked;
                Settings.AllowUsersAddNewAccounts =
                    intAllowUsersAddNewAccounts.Checked;
                Settings.AllowUsersChangeAccountsDef =
                    intAllowUsersChangeAccountsDef.Checked;

                try
                {
                    Settings.DefaultUserCharset =
                        Int32.Parse(txtDefaultUserCharset.Value, CultureInfo.InvariantCulture);
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }
                Settings.AllowUsersChangeCharset =
                    intAllowUsersChangeCharset.Checked;

                // Stores the list position, the counterpart of the index check in InitData.
                Settings.DefaultTimeZone = (short)txtDefaultTimeZone.SelectedIndex;
                Settings.AllowUsersChangeTimeZone =
                    intAllowUsersChangeTimeOffset.Checked;

                Settings.TakeImapQuota =
                    intTakeImapQuota.Checked;

                // After writing, the application-wide entry under webmail_settings is removed, so
                // a copy held there does not outlast this save.
                Settings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());
                Context.Application.Remove("webmail_settings");
            }
            else
            {
                // If GetDomain throws, the error is shown and the fields below go into this blank
                // instance. If it returns null, the first assignment throws and the outer handler
                // reports failure.
                Domain domain = new Domain();

                try
                {
                    domain = Domain.GetDomain(_filter);
                }
                catch (Exception ex)
                {
                    AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
                    Log.WriteException(ex);
                }

                // The URL field is visible only in domain mode and is written only here and in the
                // reset.
                domain.Url = txtUrl.Value;

                domain.Site_name = txtSiteName.Value;

                domain.Settings_mail_inc_host = txtIncomingMail.Value;

                try
                {
                    domain.Settings_mail_inc_port =
                    Int32.Parse(intIncomingMailPort.Value, CultureInfo.InvariantCulture);
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }

                switch (intIncomingMailProtocol.Value.ToLower(CultureInfo.InvariantCulture))
                {
                    case "pop3":
                        domain.Settings_mail_protocol =
                            IncomingMailProtocol.Pop3;
                        break;
                    case "imap4":
                        domain.Settings_mail_protocol =
                            IncomingMailProtocol.Imap4;
                        break;
                    case "xmail":
                        domain.Settings_mail_protocol =
                            IncomingMailProtocol.WMServer;
                        break;
                }

                domain.Settings_mail_out_host = txtOutgoingMail.Value;

                try
                {
                    domain.Settings_mail_out_port =
                        Int32.Parse(intOutgoingMailPort.Value, CultureInfo.InvariantCulture);
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }

                domain.Settings_mail_out_auth = intReqSmtpAuthentication.Checked;
                domain.Allow_direct_mode = intAllowDirectMode.Checked;
                domain.Direct_mode_id_def = intDirectModeIsDefault.Checked;

                try
                {
                    // Converted to bytes like the global limit, keeping both stores in the same
                    // unit.
                    domain.Attachment_size_limit =
                        Int64.Parse(intAttachmentSizeLimit.Value, CultureInfo.InvariantCulture) * 1024;
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }
                domain.Allow_attachment_limit =
                    intEnableAttachmentSizeLimit.Checked;

                try
                {
                    domain.Mailbox_size_limit =
                        Int64.Parse(intMailboxSizeLimit.Value, CultureInfo.InvariantCulture) * 1024;
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }
                domain.Allow_mailbox_limit =
                    intEnableMailboxSizeLimit.Checked;

                domain.Allow_new_users_change_settings =
                    intAllowUsersChangeEmailSettings.Checked;
                domain.Allow_auto_reg_on_login = intAllowNewUsersRegister.Checked;
                domain.Allow_users_add_accounts =
                    intAllowUsersAddNewAccounts.Checked;
                domain.Allow_users_change_account_def =
                    intAllowUsersChangeAccountsDef.Checked;

                try
                {
                    domain.Def_user_charset =
                        Int32.Parse(txtDefaultUserCharset.Value, CultureInfo.InvariantCulture);
                }
                catch (Exception ex) { Log.WriteException(ex); AdminPanelUtils.SetPageReportMessage(this.Page, ex.Message); }
                domain.Allow_users_change_charset =
                    intAllowUsersChangeCharset.Checked;

                domain.Def_user_timezone = (short)txtDefaultTimeZone.SelectedIndex;
                domain.Allow_users_change_timezone =
                    intAllowUsersChangeTimeOffset.Checked;

                domain.Take_quota =
                    intTakeImapQuota.Checked;

                // Persists the domain record; any exception here reaches the outer catch and shows
                // the failure message.
                domain.Save();
            }

            // Reached only when nothing escaped the inner try blocks; anything else, such as a
            // failed save, lands in the catch below.
            AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");
        }
        catch (Exception ex)
        {
            Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!");
        }
    }

    /// <summary>
    /// Makes the domain inherit the current global values and empties its URL. Both sides hold
    /// bytes, so size limits are copied as-is without kilobyte conversion. The button is only
    /// visible in domain mode.
    /// </summary>
    protected void ResetButton_Click(object sender, EventArgs e)
    {
        try
        {
            // The global settings are the source of every value copied below.
            WebMail.WebmailSettings settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());

            Domain domain = new Domain();

            try
            {
                domain = Domain.GetDomain(_filter);
            }
            catch (Exception ex)
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
                Log.WriteException(ex);
            }

            if (domain != null)
            {
                // Cleared rather than inherited, since the global settings carry no URL.
                domain.Url = "";

                domain.Site_name = settings.SiteName;

                domain.Settings_mail_inc_host = settings.IncomingMailServer;
                domain.Settings_mail_inc_port = settings.IncomingMailPort;
                domain.Settings_mail_protocol = settings.IncomingMailProtocol;
                domain.Settings_mail_out_host = settings.OutgoingMailServer;
                domain.Settings_mail_out_port = settings.OutgoingMailPort;
                domain.Settings_mail_out_auth = settings.ReqSmtpAuth;
                domain.Allow_direct_mode = settings.AllowDirectMode;
                domain.Direct_mode_id_def = settings.DirectModeIsDefault;

                domain.Attachment_size_limit = settings.AttachmentSizeLimit;
                domain.Allow_attachment_limit = settings.EnableAttachmentSizeLimit;

                domain.Mailbox_size_limit = settings.MailboxSizeLimit;
                domain.Allow_mailbox_limit = settings.EnableMailboxSizeLimit;

                domain.Allow_new_users_change_settings = settings.AllowUsersChangeEmailSettings;
                domain.Allow_auto_reg_on_login = settings.AllowNewUsersRegister;
                domain.Allow_users_add_accounts = settings.AllowUsersAddNewAccounts;
                domain.Allow_users_change_account_def = settings.AllowUsersChangeAccountsDef;

                domain.Def_user_charset = settings.DefaultUserCharset;
                domain.Allow_users_change_charset = settings.AllowUsersChangeCharset;

                domain.Def_user_timezone = settings.DefaultTimeZone;
                domain.Allow_users_change_timezone = settings.AllowUsersChangeTimeZone;

                domain.Take_quota = settings.TakeImapQuota;

                domain.Save();

                // Page_Load skips InitData on postback, so it is called here to show the reset
                // values instead of the posted ones.
                InitData();
            }

            AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");
        }
        catch (Exception ex)
        {
            // Covers failures in loading the settings, the copy or Save; the lookup error above is
            // reported separately and does not stop the reset.
            Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!");
        }
    }
}
