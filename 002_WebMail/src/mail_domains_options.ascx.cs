/*
 * Loads the server's domain names into form fields and writes them back to XMServerSettings.
 * RootDomain is always written with false as the first argument. The HELO, SMTP-server and POP3
 * domains each have a checkbox that follows the row's IsComment flag. The advanced block is hidden
 * by CSS unless the admin panel's AdvancedOptions is set.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class PlugIns_Server_Controls_mail_domains_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected void Page_Load(object sender, System.EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        // The host page must be a DefaultPage, otherwise the cast throws.
        AdminPanelSettings adminSettings = ((DefaultPage)this.Page).Settings;

        if (!adminSettings.AdvancedOptions)
        {
            divAdvanced.Attributes.Add("class", "wm_hide");
        }

        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("RootDomain");
        if (xmRow != null)
        {
            var_RootDomain.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("HeloDomain");
        if (xmRow != null)
        {
            var_HeloDomain.Value = xmRow.Value;
            // The box shows whether the row is active, and the text is filled even for a commented
            // row.
            check_HeloDomain.Checked = !xmRow.IsComment;
        }

        xmRow = xmSettings.GetXMSettingsRow("SmtpServerDomain");
        if (xmRow != null)
        {
            var_SmtpServerDomain.Value = xmRow.Value;
            check_SmtpServerDomain.Checked = !xmRow.IsComment;
        }

        xmRow = xmSettings.GetXMSettingsRow("POP3Domain");
        if (xmRow != null)
        {
            var_POP3Domain.Value = xmRow.Value;
            check_POP3Domain.Checked = !xmRow.IsComment;
        }
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "RootDomain", var_RootDomain.Value));
        // An unchecked box passes true as the first argument, the inverse of the !IsComment
        // reading in InitControl, so the domain text is kept in a commented row.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_HeloDomain.Checked, "HeloDomain", var_HeloDomain.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_SmtpServerDomain.Checked, "SmtpServerDomain", var_SmtpServerDomain.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_POP3Domain.Checked, "POP3Domain", var_POP3Domain.Value));
        this.Context.Application.Remove("XMServerSettings");
    }
}
