/*
 * Maps the SMTP settings form to server setting rows in both directions. InitControl copies
 * existing rows into checkboxes and text fields, and SaveSettings writes each field back as a row
 * into the object it is given, leaving persistence to the caller. Optional settings use a checkbox
 * beside a text box: the checkbox reflects whether the row is commented out, so unchecking keeps
 * the value but stores it commented.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using WebMail;

public class PlugIns_Server_Controls_smtp_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected HtmlInputCheckBox box_SmtpProto;
    protected HtmlInputCheckBox check_SmtpPort;
    protected HtmlInputText var_SmtpPort;
    protected HtmlInputCheckBox check_SmtpPortSSL;
    protected HtmlInputText var_SmtpPortSSL;
    protected HtmlInputCheckBox box_EnableSMTP_TLS;
    protected HtmlInputCheckBox box_EnableAuthSMTP_POP3;
    protected HtmlInputCheckBox check_MaxMessageSize;
    protected HtmlInputText var_MaxMessageSize;
    protected HtmlGenericControl divAdvanced;
    protected HtmlInputCheckBox check_SmtpGwConfig;
    protected HtmlInputRadioButton SmtpGlobalGatewayOptionsDefaultRadioID;
    protected HtmlInputRadioButton SmtpGlobalGatewayOptionsCustomRadioID;
    protected HtmlInputText var_SmtpGwConfig;
    protected HtmlInputCheckBox check_DefaultSMTPGateways;
    protected HtmlInputRadioButton DefaultSmtpGatewayListDefaultRadioID;
    protected HtmlInputRadioButton DefaultSmtpGatewayListCustomRadioID;
    protected HtmlInputText var_DefaultSMTPGateways;
    protected HtmlInputCheckBox check_SmtpConfig;
    protected HtmlInputRadioButton SmtpAuthDefaultRadioID;
    protected HtmlInputRadioButton SmtpAuthCustomRadioID;
    protected HtmlInputText var_SmtpConfig;
    protected HtmlInputCheckBox box_AllowSmtpVRFY;
    protected HtmlInputHidden var_DefaultSmtpPerms;

    protected void Page_Load(object sender, EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        XMSettingsRow row;

        AdminPanelSettings adminPanelSettings = (Page as DefaultPage).Settings;

        // Advanced fields are hidden with a CSS class rather than removed, so they are still
        // rendered, posted and saved.
        if (adminPanelSettings.AdvancedOptions == false)
        {
            divAdvanced.Attributes.Add("class", "wm_hide");
        }

        // A missing row leaves its field at the markup default; the same holds for every lookup
        // below.
        row = xmSettings.GetXMSettingsRow("SmtpProto");
        if (row != null)
        {
            // SmtpProto is inverted: the box is checked when the stored value is 0, and
            // SaveSettings writes 0 back when it is checked.
            box_SmtpProto.Checked = (row.Value == "0");
        }

        row = xmSettings.GetXMSettingsRow("SmtpPort");
        if (row != null)
        {
            var_SmtpPort.Value = row.Value;
        }

        row = xmSettings.GetXMSettingsRow("SmtpPortSSL");
        if (row != null)
        {
            var_SmtpPortSSL.Value = row.Value;
        }

        row = xmSettings.GetXMSettingsRow("EnableSMTP-TLS");
        if (row != null)
        {
            box_EnableSMTP_TLS.Checked = (row.Value == "1");
        }

        row = xmSettings.GetXMSettingsRow("EnableAuthSMTP-POP3");
        if (row != null)
        {
            box_EnableAuthSMTP_POP3.Checked = (row.Value == "1");
        }

        row = xmSettings.GetXMSettingsRow("SmtpGwConfig");
        if (row != null)
        {
            // IsComment drives the checkbox while the value is shown either way, so a commented
            // row still displays its text.
            check_SmtpGwConfig.Checked = (!row.IsComment);
            var_SmtpGwConfig.Value = row.Value;
        }

        row = xmSettings.GetXMSettingsRow("DefaultSMTPGateways");
        if (row != null)
        {
            check_DefaultSMTPGateways.Checked = (!row.IsComment);
            var_DefaultSMTPGateways.Value = row.Value;
        }

        row = xmSettings.GetXMSettingsRow("SmtpConfig");
        if (row != null)
        {
            check_SmtpConfig.Checked = (!row.IsComment);
            var_SmtpConfig.Value = row.Value;
        }

        row = xmSettings.GetXMSettingsRow("DefaultSmtpPerms");
        if (row != null)
        {
            // DefaultSmtpPerms has no visible field here; the hidden input carries the stored
            // value through to SaveSettings.
            var_DefaultSmtpPerms.Value = row.Value;
        }

        row = xmSettings.GetXMSettingsRow("AllowSmtpVRFY");
        if (row != null)
        {
            box_AllowSmtpVRFY.Checked = (row.Value == "1");
        }

        row = xmSettings.GetXMSettingsRow("MaxMessageSize");
        if (row != null)
        {
            check_MaxMessageSize.Checked = !row.IsComment;
            var_MaxMessageSize.Value = row.Value;
        }
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        // Rows are created with a first argument of false for always-active settings and !Checked
        // for optional ones, mirroring how IsComment sets the checkboxes on load.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "SmtpProto", box_SmtpProto.Checked ? "0" : "1"));

        // Port values are written exactly as typed, so an empty text box is saved as an empty
        // value.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "SmtpPort", var_SmtpPort.Value));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "SmtpPortSSL", var_SmtpPortSSL.Value));

        if (box_EnableSMTP_TLS.Checked == true)
        {
            xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "EnableSMTP-TLS", "1"));
        }
        else
        {
            xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "EnableSMTP-TLS", "0"));
        }

        if (box_EnableAuthSMTP_POP3.Checked == true)
        {
            xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "EnableAuthSMTP-POP3", "1"));
        }
        else
        {
            xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "EnableAuthSMTP-POP3", "0"));
        }

        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_SmtpGwConfig.Checked, "SmtpGwConfig", var_SmtpGwConfig.Value));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_DefaultSMTPGateways.Checked, "DefaultSMTPGateways", var_DefaultSMTPGateways.Value));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_SmtpConfig.Checked, "SmtpConfig", var_SmtpConfig.Value));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "DefaultSmtpPerms", var_DefaultSmtpPerms.Value));

        if (box_AllowSmtpVRFY.Checked == true)
        {
            xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "AllowSmtpVRFY", "1"));
        }
        else
        {
            xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "AllowSmtpVRFY", "0"));
        }

        // AllowSmtpETRN has no field on this form and is written as 1 on every save.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "AllowSmtpETRN", "1"));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_MaxMessageSize.Checked, "MaxMessageSize", var_MaxMessageSize.Value));

        // Removes the application-wide XMServerSettings entry so later requests do not read
        // earlier values from it. This runs before the caller persists the object.
        Context.Application.Remove("XMServerSettings");
    }
}
