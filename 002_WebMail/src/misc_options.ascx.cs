/*
 * Loads assorted server settings into form fields and saves them back to XMServerSettings: the
 * finger listener, MTA and resource limits, the DNS host and header options. Plain fields are
 * written with false as the first argument. Fields with an enable checkbox tie that box to the
 * row's IsComment flag, checked for an active row. SaveSettings ends by removing the
 * application-state copy of the settings.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class PlugIns_Server_Controls_misc_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected void Page_Load(object sender, System.EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("FingerProto");
        if (xmRow != null)
        {
            // The box is checked when the value is "0", and SaveSettings writes "0" for checked,
            // so a stored "1" loads unchecked and saves back as "1".
            box_FingerProto.Checked = (xmRow.Value == "0");
        }

        xmRow = xmSettings.GetXMSettingsRow("FingerPort");
        if (xmRow != null)
        {
            var_FingerPort.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("MaxMTAOps");
        if (xmRow != null)
        {
            // The text is copied even when the row is commented. Saving with the box unchecked
            // writes it back as a commented row.
            check_MaxMTAOps.Checked = !xmRow.IsComment;
            var_MaxMTAOps.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("SmartDNSHost");
        if (xmRow != null)
        {
            var_SmartDNSHost.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("SmtpMinDiskSpace");
        if (xmRow != null)
        {
            check_SmtpMinDiskSpace.Checked = !xmRow.IsComment;
            var_SmtpMinDiskSpace.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("SmtpMinVirtMemSpace");
        if (xmRow != null)
        {
            check_SmtpMinVirtMemSpace.Checked = !xmRow.IsComment;
            var_SmtpMinVirtMemSpace.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("Pop3MinVirtMemSpace");
        if (xmRow != null)
        {
            check_Pop3MinVirtMemSpace.Checked = !xmRow.IsComment;
            var_Pop3MinVirtMemSpace.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("FetchHdrTags");
        if (xmRow != null)
        {
            check_FetchHdrTags.Checked = !xmRow.IsComment;
            var_FetchHdrTags.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("DisableEmitAuthUser");
        if (xmRow != null)
        {
            // Only "1" checks the box; any other stored value is saved back as "0".
            box_DisableEmitAuthUser.Checked = (xmRow.Value == "1") ? true : false;
        }

        xmRow = xmSettings.GetXMSettingsRow("ReceivedHdrType");
        if (xmRow != null)
        {
            check_ReceivedHdrType.Checked = !xmRow.IsComment;
            // The stored value is an option index, not option text: "2" selects the third option.
            // Int32.Parse throws FormatException on a non-numeric value, and nothing here catches
            // it.
            var_ReceivedHdrType.SelectedIndex = Int32.Parse(xmRow.Value);
        }

    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "FingerProto", box_FingerProto.Checked ? "0" : "1"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "FingerPort", var_FingerPort.Value));
        // The first argument is the inverse of the box, matching the !IsComment reading in
        // InitControl, so the check state round-trips.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_MaxMTAOps.Checked, "MaxMTAOps", var_MaxMTAOps.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "SmartDNSHost", var_SmartDNSHost.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_SmtpMinDiskSpace.Checked, "SmtpMinDiskSpace", var_SmtpMinDiskSpace.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_SmtpMinVirtMemSpace.Checked, "SmtpMinVirtMemSpace", var_SmtpMinVirtMemSpace.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_Pop3MinVirtMemSpace.Checked, "Pop3MinVirtMemSpace", var_Pop3MinVirtMemSpace.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_FetchHdrTags.Checked, "FetchHdrTags", var_FetchHdrTags.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "DisableEmitAuthUser", box_DisableEmitAuthUser.Checked ? "1" : "0"));
        // Saves the selected index as text, the same form that InitControl parses, so "2"
        // round-trips to the third option.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_ReceivedHdrType.Checked, "ReceivedHdrType", var_ReceivedHdrType.SelectedIndex.ToString()));
        // Removes the application-state entry, so later requests do not read settings held before
        // this save.
        this.Context.Application.Remove("XMServerSettings");
    }
}
