/*
 * Edit form for one mail domain, chosen by the numeric uid query parameter. Page_Load loads every
 * .ascx in the Tabs folder as an AdminPanelTab, hands each the domain and the cached settings, and
 * renders them as switchable tabs. It then fills the incoming and outgoing server fields from the
 * domain. Save first lets each tab save, then writes the form either into the domain record or,
 * for the default domain, into the global settings. After a global save the settings cache is
 * reset so later requests see the change.
 */
using System;
using System.IO;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using WebMail;

public class ModulesDomains_domain_edit : System.Web.UI.UserControl
{
    protected string domainName;
    protected HtmlTableRow trShowUsers;
    protected HtmlTableRow trOverrideSettings;
    protected HtmlInputCheckBox chOverrideSettings;
	protected HtmlSelect selIncomingMailProto;
    protected HtmlInputText txtIncomingMail;
    protected HtmlInputText txtIncomingPort;
    protected HtmlInputCheckBox chkIncomingUseSSL;
    protected HtmlInputText txtOutgoingMail;
    protected HtmlInputText txtOutgoingPort;
    protected HtmlInputCheckBox chkUseSSL;
    protected HtmlInputRadioButton radio1;
    protected HtmlInputRadioButton radio2;
    protected HtmlInputText txtAuthLogin;
    protected HtmlInputPassword txtAuthPassword;
    protected HtmlInputRadioButton radio3;
    protected Literal MenuTabsLiteral;
    protected PlaceHolder ContentTabsPlaceHolder;

	#region load html events
	protected void Page_Load(object sender, EventArgs e)
    {
        Page.Form.Attributes["autocomplete"] = "off";
        // filter keeps the raw uid text even when it is not a number.
        filter = (Request.QueryString["uid"] != null) ? Request.QueryString["uid"] : "";
        settings = new SettingsCreator().Create();
        DirectoryInfo di = new DirectoryInfo(MapPath("Tabs"));

        int intDomID = 0;
        // A missing or non-numeric uid leaves dom null; the page then builds no tabs and leaves
        // every field empty.
        if (Request.QueryString["uid"] != null)
        {
            if ( int.TryParse(Request.QueryString["uid"], out intDomID) )
            {
                dom = Domain.GetDomain(intDomID);
            }
        }

        if (dom != null)
        {
            domainName = dom.Name;
            if (di.Exists)
            {
                FileInfo[] fiTabCollection = di.GetFiles("*.ascx");

                foreach (FileInfo fi in fiTabCollection)
                {
                    // The cast requires each control in Tabs to inherit AdminPanelTab.
                    var tabControl = (AdminPanelTab)LoadControl("Tabs/" + fi.Name);
                    if (tabControl != null)
                    {
                        tabControl.Data = dom;
                        tabControl.settings = settings;
                        tabs.Add(tabControl);
                    }
                }
            }

            // Sort runs twice with different flags: placeholder content follows the first
            // ordering, while the menu markup and click handlers follow the second.
            AdminPanelTabCollection.Sort(tabs, false);

            foreach (AdminPanelTab iTab in tabs )
            {
                ContentTabsPlaceHolder.Controls.Add(iTab);
            }

            AdminPanelTabCollection.Sort(tabs, true);

            MenuTabsLiteral.Text = "";
            switcher_tab_js = "";
            foreach (AdminPanelTab iTab in tabs)
            {
                // The tab with Order 1 gets class wm_settings_switcher_select_item, marking it as
                // the initial selection; other tabs get wm_settings_switcher_item. The rel
                // attribute ties each menu item to content_custom_tab_ plus its TabID.
                MenuTabsLiteral.Text += String.Format("<div class=\"wm_settings_switcher_{2}item\" rel=\"content_custom_tab_{0}\" id=\"switcher_tab_id_{0}\">{1}</div>",
                    iTab.TabID,
                    iTab.TabName,
                    (iTab.Order == 1) ? "select_" : "");

                switcher_tab_js += String.Format("$('#switcher_tab_id_{0}').click(SwitcherTabHandler);", iTab.TabID);
            }

            txtIncomingMail.Value = dom.MailIncomingHost;
            txtIncomingPort.Value = dom.MailIncomingPort.ToString();
            txtOutgoingMail.Value = dom.MailOutgoingHost;
            txtOutgoingPort.Value = dom.MailOutgoingPort.ToString();
            txtAuthLogin.Value = dom.MailOutgoingLogin;
            // The stored password is never sent to the browser; this mask stands for it (a password
            // input does not render it, so the field comes back empty: Save takes that as the mask).
            // Save keeps the stored password while the field still holds the mask, including when
            // a user types exactly these seven asterisks.
            txtAuthPassword.Value = "*******";
			chkUseSSL.Checked = dom.MailOutgoingUseSSL;
            chkIncomingUseSSL.Checked = dom.MailIncomingUseSSL;

            // Index 0 of the select is POP3 and any other index means IMAP4, matching the mapping
            // in Save.
            selIncomingMailProto.SelectedIndex = (dom.MailIncomingProtocol == IncomingMailProtocol.Pop3) ? 0 : 1;

            if (!dom.IsDefault)
            {
                chOverrideSettings.Checked = dom.OverrideSettings;
                object overideDomain = AdminPanelUtils.LoadState("OverrideDefSettingsDomID", Session);
                // The protocol select is shown only for the domain whose id is stored in session
                // under OverrideDefSettingsDomID. Otherwise a label such as (POP3) is built from
                // the enum name.
                if (overideDomain != null && dom.ID == (int)overideDomain)
                {
                    selIncomingMailProto.Visible = true;
                }
                else
                {
                    selIncomingMailProto.Visible = false;
                    MailIncomingProtocol = "(" + dom.MailIncomingProtocol.ToString().ToUpper() + ")";
                }
                
            }
            else
            {
                // The default domain hides the users and override rows.
                trShowUsers.Visible = trOverrideSettings.Visible = false;
            }

            // Only the radio that matches the stored SMTP authentication type is checked.
            if (dom.MailOutgoingAuthentication == SMTPAuthType.NoAuth)
            {
                radio1.Checked = true;
            }
            if (dom.MailOutgoingAuthentication == SMTPAuthType.AuthLogin)
            {
                radio2.Checked = true;
            }
            if (dom.MailOutgoingAuthentication == SMTPAuthType.AuthCurrentUser)
            {
                radio3.Checked = true;
            }
        }
    }
	#endregion

	#region _OnSave event
    protected void Save(object sender, EventArgs e)
    {
        // Tabs save first and work on the same dom object, so the form values written below are
        // applied on top of theirs.
        foreach (AdminPanelTab iTab in tabs)
        {
            iTab.Save(sender, e);
        }

        if (txtAuthPassword.Value == "") txtAuthPassword.Value = "*******";
        if (!dom.IsDefault)
        {
            dom.OverrideSettings = chOverrideSettings.Checked;
            dom.MailIncomingHost = txtIncomingMail.Value;
            // int.Parse throws on a blank or non-numeric port, ending Save before anything is
            // stored.
            dom.MailIncomingPort = int.Parse(txtIncomingPort.Value);
            dom.MailOutgoingHost = txtOutgoingMail.Value;
            dom.MailOutgoingPort = int.Parse(txtOutgoingPort.Value);
            dom.MailOutgoingLogin = txtAuthLogin.Value;
            if (txtAuthPassword.Value != "*******")
            {
                dom.MailOutgoingPassword = txtAuthPassword.Value;
            }
            dom.MailOutgoingUseSSL = chkUseSSL.Checked;
            dom.MailIncomingUseSSL = chkIncomingUseSSL.Checked;

            // If more than one radio were checked, the last one tested wins.
            if (radio1.Checked)
            {
                dom.MailOutgoingAuthentication = SMTPAuthType.NoAuth;
            }
            if (radio2.Checked)
            {
                dom.MailOutgoingAuthentication = SMTPAuthType.AuthLogin;
            }
            if (radio3.Checked)
            {
                dom.MailOutgoingAuthentication = SMTPAuthType.AuthCurrentUser;
            }

			dom.MailIncomingProtocol = IncomingMailProtocol.Imap4;
			if (selIncomingMailProto.SelectedIndex == 0)
			{
				dom.MailIncomingProtocol = IncomingMailProtocol.Pop3;
			}

            if (!dom.OverrideSettings)
            {
                // Without override, dom is rebuilt from the id, name and mail server values only.
                // Anything else set on the old object, including by tabs, is not passed to the
                // constructor.
                dom = new Domain(dom.ID,dom.Name,dom.MailIncomingProtocol,dom.MailIncomingHost,dom.MailIncomingPort,dom.MailIncomingUseSSL,dom.MailOutgoingHost,dom.MailOutgoingPort,dom.MailOutgoingUseSSL,dom.MailOutgoingAuthentication);
            }

            if (!dom.Internal)
            {
                // The plugin manager's domain_exists answer can only turn Internal on; a domain
                // that is already internal skips the check.
                object[] pars = new object[] { dom.Name };
                object resutObject = new PluginManagerCreator().Create().Execute("domain_exists", ref pars);
                if (Convert.ToBoolean(resutObject))
                {
                    dom.Internal = true;
                }
            }
            
            dom.Save();
        }
        else
        {
            settings.Webmail.IncomingMailServer = txtIncomingMail.Value;
            settings.Webmail.IncomingMailPort = int.Parse(txtIncomingPort.Value);
            settings.Webmail.OutgoingMailServer = txtOutgoingMail.Value;
            settings.Webmail.OutgoingMailPort = int.Parse(txtOutgoingPort.Value);
            settings.Webmail.OutgoingMailLogin = txtAuthLogin.Value;
            if (txtAuthPassword.Value != "*******")
            {
                settings.Webmail.OutgoingMailPassword = txtAuthPassword.Value;
            }
            settings.Webmail.OutgoingMailUseSSL = chkUseSSL.Checked;
            settings.Webmail.IncomingMailUseSSL = chkIncomingUseSSL.Checked;

            if (radio1.Checked)
            {
                settings.Webmail.ReqSmtpAuth = SMTPAuthType.NoAuth;
            }
            if (radio2.Checked)
            {
                settings.Webmail.ReqSmtpAuth = SMTPAuthType.AuthLogin;
            }
            if (radio3.Checked)
            {
                settings.Webmail.ReqSmtpAuth = SMTPAuthType.AuthCurrentUser;
            }

			settings.Webmail.IncomingMailProtocol = IncomingMailProtocol.Imap4;
			if (selIncomingMailProto.SelectedIndex == 0)
			{
				settings.Webmail.IncomingMailProtocol = IncomingMailProtocol.Pop3;
			}
			// The default domain's servers live in global settings, so they are saved there and
			// the cached copy is dropped for the next Create to reload.
			settings.Save();
            new SettingsCreator().Reset();
        }

        // Clears the session flag that showed the protocol select for one domain.
        AdminPanelUtils.SaveState("OverrideDefSettingsDomID", null, Session);
        Response.Redirect("default.aspx?mid=domains", false);
    }
    #endregion

    protected AdminPanelTabCollection tabs = new AdminPanelTabCollection();
    public string switcher_tab_js = "";

    private Domain dom = null;
    private Settings settings = null;
    public string filter = string.Empty;

    public string MailIncomingProtocol = string.Empty;
}
