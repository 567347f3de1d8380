/*
 * Maps the delivery-error and notification settings between XMServerSettings rows and form fields.
 * InitControl hides the advanced block unless the admin panel's AdvancedOptions is set, then
 * copies each row it finds into its input. SaveSettings writes every field back and removes the
 * application-state copy. Four rows have an enable checkbox tied to the row's IsComment flag, and
 * the rest are always written with false as the first argument.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class PlugIns_Server_Controls_errors_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected void Page_Load(object sender, System.EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        // Requires the host page to be a DefaultPage, or the cast throws.
        AdminPanelSettings adminSettings = ((DefaultPage)this.Page).Settings;

        if (!adminSettings.AdvancedOptions)
        {
            // Hiding is by CSS class only, so these fields still post back and are saved.
            divAdvanced.Attributes.Add("class", "wm_hide");
        }

        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("ErrorsAdmin");
        if (xmRow != null)
        {
            var_ErrorsAdmin.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("TempErrorsAdmin");
        if (xmRow != null)
        {
            var_TempErrorsAdmin.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("NotifyMsgLinesExtra");
        if (xmRow != null)
        {
            var_NotifyMsgLinesExtra.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("NotifySendLogToSender");
        if (xmRow != null)
        {
            // Only the exact string "1" checks the box. Any other value, such as "yes", loads
            // unchecked and is saved back as "0".
            box_NotifySendLogToSender.Checked = (xmRow.Value == "1") ? true : false;
        }

        xmRow = xmSettings.GetXMSettingsRow("SMTP-MaxErrors");
        if (xmRow != null)
        {
            var_SMTP_MaxErrors.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("CustomSMTPMessage");
        if (xmRow != null)
        {
            // A commented row loads with the box unchecked but still puts its value into the text
            // field.
            check_CustomSMTPMessage.Checked = !xmRow.IsComment;
            var_CustomSMTPMessage.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("CustMapsList");
        if (xmRow != null)
        {
            check_CustMapsList.Checked = !xmRow.IsComment;
            var_CustMapsList.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("NotifyTryPattern");
        if (xmRow != null)
        {
            var_NotifyTryPattern.Value = xmRow.Value;
            check_NotifyTryPattern.Checked = !xmRow.IsComment;
        }

        xmRow = xmSettings.GetXMSettingsRow("Pop3SyncErrorAccount");
        if (xmRow != null)
        {
            var_Pop3SyncErrorAccount.Value = xmRow.Value;
            check_Pop3SyncErrorAccount.Checked = !xmRow.IsComment;
        }

        xmRow = xmSettings.GetXMSettingsRow("RemoveSpoolErrors");
        if (xmRow != null)
        {
            box_RemoveSpoolErrors.Checked = (xmRow.Value == "1") ? true : false;
        }
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "ErrorsAdmin", var_ErrorsAdmin.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "TempErrorsAdmin", var_TempErrorsAdmin.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "NotifyMsgLinesExtra", var_NotifyMsgLinesExtra.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "NotifySendLogToSender", box_NotifySendLogToSender.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "SMTP-MaxErrors", var_SMTP_MaxErrors.Value));
        // The first argument is the inverse of the box, which matches how InitControl set it from
        // !IsComment. An unchecked box therefore writes the text back as a commented row instead
        // of discarding it.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_CustomSMTPMessage.Checked, "CustomSMTPMessage", var_CustomSMTPMessage.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_CustMapsList.Checked, "CustMapsList", var_CustMapsList.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_NotifyTryPattern.Checked, "NotifyTryPattern", var_NotifyTryPattern.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_Pop3SyncErrorAccount.Checked, "Pop3SyncErrorAccount", var_Pop3SyncErrorAccount.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "RemoveSpoolErrors", box_RemoveSpoolErrors.Checked ? "1" : "0"));
        // Removes the application-state entry, so later requests do not use settings held before
        // this save.
        this.Context.Application.Remove("XMServerSettings");
    }
}
