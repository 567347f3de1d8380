/*
 * Copies the POP3 listener settings between XMServerSettings rows and form fields, and on save
 * removes the application-state copy of the settings.
 */
using System;

public partial class PlugIns_Server_Controls_pop3_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected void Page_Load(object sender, System.EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("Pop3Proto");
        if (xmRow != null)
        {
            // The flag is inverted: "0" checks the box, and SaveSettings writes "0" for a checked
            // box and "1" otherwise.
            box_Pop3Proto.Checked = (xmRow.Value == "0");
        }

        xmRow = xmSettings.GetXMSettingsRow("Pop3Port");
        if (xmRow != null)
        {
            var_Pop3Port.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("Pop3PortSSL");
        if (xmRow != null)
        {
            var_Pop3PortSSL.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("EnablePOP3-TLS");
        if (xmRow != null)
        {
            // Only "1" checks the box. SaveSettings writes "1" or "0", so any other stored value
            // is saved back as "0".
            box_EnablePOP3_TLS.Checked = (xmRow.Value == "1");
        }

    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Pop3Proto", box_Pop3Proto.Checked ? "0" : "1"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Pop3Port", var_Pop3Port.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Pop3PortSSL", var_Pop3PortSSL.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "EnablePOP3-TLS", box_EnablePOP3_TLS.Checked ? "1" : "0"));
        this.Context.Application.Remove("XMServerSettings");
    }
}
