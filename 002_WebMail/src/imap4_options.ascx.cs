/*
 * Loads the IMAP4 listener settings into form fields and writes them back as rows with false as
 * the first argument, then removes the application-state entry for the settings.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class imap4_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected void Page_Load(object sender, System.EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("Imap4Proto");
        if (xmRow != null)
        {
            // The box is checked when the value is "0", and SaveSettings writes "0" for checked
            // and "1" otherwise, so the inverted flag round-trips.
            box_Imap4Proto.Checked = (xmRow.Value == "0");
        }

        xmRow = xmSettings.GetXMSettingsRow("Imap4Port");
        if (xmRow != null)
        {
            var_Imap4Port.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("Imap4PortSSL");
        if (xmRow != null)
        {
            var_Imap4PortSSL.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("Imap4_DLL");
        if (xmRow != null)
        {
            // The value is held in a hidden input, so it is posted back and saved as whatever the
            // form sends.
            var_Imap4_DLL.Value = xmRow.Value;
        }
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Imap4Proto", box_Imap4Proto.Checked ? "0" : "1"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Imap4Port", var_Imap4Port.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Imap4PortSSL", var_Imap4PortSSL.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Imap4_DLL", var_Imap4_DLL.Value));
        this.Context.Application.Remove("XMServerSettings");
    }
}
