/*
 * Toggles per-service log flags stored as "1"/"0" rows in XMServerSettings. InitControl checks
 * each box whose row equals "1", and SaveSettings writes all eight back with false as the first
 * argument before removing the application-state copy. Page_Load separately loads its own settings
 * instance to decide whether the IMAP4 log row is shown.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

public partial class PlugIns_Server_Controls_logging_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    public void InitControl(XMServerSettings xmSettings)
    {
        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("LogGLOBAL");
        if (xmRow != null)
        {
            // A missing row leaves the box as the markup sets it, while a row with any value other
            // than "1" unchecks it.
            box_LogGLOBAL.Checked = (xmRow.Value == "1") ? true : false;
        }

      xmRow = xmSettings.GetXMSettingsRow("LogPOP3");
        if (xmRow != null)
        {
            box_LogPOP3.Checked = (xmRow.Value == "1") ? true : false;
        }

        xmRow = xmSettings.GetXMSettingsRow("LogSMTP");
        if (xmRow != null)
        {
            box_LogSMTP.Checked = (xmRow.Value == "1") ? true : false;
        }

        xmRow = xmSettings.GetXMSettingsRow("LogIMAP4");
        if (xmRow != null)
        {
            box_LogIMAP4.Checked = (xmRow.Value == "1") ? true : false;
        }

        xmRow = xmSettings.GetXMSettingsRow("Pop3LogPasswd");
        if (xmRow != null)
        {
            box_Pop3LogPasswd.Checked = (xmRow.Value == "1") ? true : false;
        }

        xmRow = xmSettings.GetXMSettingsRow("LogCTRL");
        if (xmRow != null)
        {
            box_LogCTRL.Checked = (xmRow.Value == "1") ? true : false;
        }
        xmRow = xmSettings.GetXMSettingsRow("LogSMAIL");
        if (xmRow != null)
        {
            box_LogSMAIL.Checked = (xmRow.Value == "1") ? true : false;
        }
        xmRow = xmSettings.GetXMSettingsRow("LogLMAIL");
        if (xmRow != null)
        {
            box_LogLMAIL.Checked = (xmRow.Value == "1") ? true : false;
        }
 
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        // Each flag is written whether or not its row existed at load time.
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogGLOBAL", box_LogGLOBAL.Checked ? "1" : "0"));      
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogPOP3", box_LogPOP3.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogIMAP4", box_LogIMAP4.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogSMTP", box_LogSMTP.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "Pop3LogPasswd", box_Pop3LogPasswd.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogCTRL", box_LogCTRL.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogSMAIL", box_LogSMAIL.Checked ? "1" : "0"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "LogLMAIL", box_LogLMAIL.Checked ? "1" : "0"));

        this.Context.Application.Remove("XMServerSettings");
    }
    protected void Page_Load(object sender, System.EventArgs e)
    {
        bool enableIMAPLog = false;
        // Builds and loads a separate XMServerSettings instead of using the one passed to
        // InitControl, so this check uses whatever LoadSettings returns on each request.
        XMServerSettings xmSettings = new XMServerSettings();
        xmSettings.LoadSettings();
        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("Imap4_DLL");
        if (xmRow != null)
        {
            // The IMAP4 log row stays visible only when Imap4_DLL is exactly "1"; a missing row
            // counts as false.
            enableIMAPLog = (xmRow.Value == "1") ? true : false;
        }
            
        if (!enableIMAPLog)
        {
            // Hiding is by CSS class only, so the checkbox still renders and SaveSettings still
            // writes LogIMAP4.
            trLogIMAP4.Attributes["class"] = "wm_hide";

        }

    }
}
