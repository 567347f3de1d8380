/*
 * Edits the server's spam and antivirus options. Plain flags and the IP ban setting go through the
 * settings rows passed in, as in the other settings controls. The Bayesian and antivirus switches
 * are instead read from and written to the server's filter table directly, by commenting or
 * uncommenting lines that contain spam or virus. The antivirus program path, command and return
 * value live in a separate INI file, read into the text fields on load and rewritten on save only
 * when antivirus is enabled. Each server-side helper logs and rethrows, so a failure aborts the
 * whole load or save.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.IO;
using XMailAdminProxy;
using WebMail;

public class PlugIns_Server_Controls_spam_blocking_options : System.Web.UI.UserControl, IXMSettingsCtrl
{
    protected HtmlInputCheckBox box_AllowNullSender;
    protected HtmlInputCheckBox box_CheckMailerDomain;
    protected HtmlInputCheckBox box_SMTP_RDNSCheck;
    protected HtmlInputCheckBox box_BayesianFilter;
    protected HtmlInputCheckBox check_SmtpMsgIPBanSpammers;
    protected HtmlInputText var_SmtpMsgIPBanSpammers;
    protected HtmlInputCheckBox check_SmtpMsgIPBanSpamAddress;
    protected HtmlInputText var_SmtpMsgIPBanSpamAddress;
    protected HtmlInputCheckBox check_SmtpMsgIPBanMaps;
    protected HtmlInputText var_SmtpMsgIPBanMaps;
    protected HtmlInputCheckBox box_AntivirusCheck;
    protected HtmlInputText xmAntiVirusInputPath;
    protected HtmlInputText xmAntiVirusInputCommand;
    protected HtmlInputText xmAntiVirusInputReturn;

    protected void Page_Load(object sender, EventArgs e)
    {
    }

    public void InitControl(XMServerSettings xmSettings)
    {
        XMSettingsRow row;

        // A missing row leaves its field at the markup default; a present row counts as on only
        // for the exact value 1.
        row = xmSettings.GetXMSettingsRow("AllowNullSender");
        if (row != null)
        {
            box_AllowNullSender.Checked = (row.Value == "1");
        }

        row = xmSettings.GetXMSettingsRow("CheckMailerDomain");
        if (row != null)
        {
            box_CheckMailerDomain.Checked = (row.Value == "1");
        }

        row = xmSettings.GetXMSettingsRow("SMTP-RDNSCheck");
        if (row != null)
        {
            box_SMTP_RDNSCheck.Checked = (row.Value == "1");
        }

        row = xmSettings.GetXMSettingsRow("SmtpMsgIPBanSpammers");
        if (row != null)
        {
            // IsComment decides the checkbox, and the value is shown even when the row is
            // commented.
            check_SmtpMsgIPBanSpammers.Checked = (!row.IsComment);
            var_SmtpMsgIPBanSpammers.Value = row.Value;
        }

        // Each of these three calls opens its own XMLayer session, so loading the form makes three
        // separate server logins.
        box_BayesianFilter.Checked = GetBayesianState();

        box_AntivirusCheck.Checked = GetAntivirusState();

        GetVirusFilterValues();
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "AllowNullSender", box_AllowNullSender.Checked ? "1" : "0"));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "CheckMailerDomain", box_CheckMailerDomain.Checked ? "1" : "0"));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "SMTP-RDNSCheck", box_SMTP_RDNSCheck.Checked ? "1" : "0"));

        xmSettings.SetXMSettingsRow(new XMSettingsRow(!check_SmtpMsgIPBanSpammers.Checked, "SmtpMsgIPBanSpammers", var_SmtpMsgIPBanSpammers.Value));

        // These write the filter table to the server immediately, independent of the caller later
        // persisting the settings rows.
        SwitchBayesianState(box_BayesianFilter.Checked);
        SwitchAntivirusState(box_AntivirusCheck.Checked);

        // With antivirus off, the INI file is left unchanged and keeps the last saved path,
        // command and return value.
        if (box_AntivirusCheck.Checked == true)
        {
            // The INI comment line always receives the literal text name.
            SetVirusFilterValues("name", xmAntiVirusInputPath.Value, xmAntiVirusInputCommand.Value, xmAntiVirusInputReturn.Value);
        }

        Context.Application.Remove("XMServerSettings");
    }

    /// <summary>
    /// Reports whether the filter table has an active line containing str: a trimmed, non-empty
    /// line that does not start with # and holds str anywhere, compared case-sensitively. For str
    /// spam, a line x spam y counts, while #x spam y does not.
    /// </summary>
    public bool GetState(string str)
    {
        bool returnState = false;
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string row = "";

            xmlayer.Login();
            xmlayer.GetAxavIni();
            row = xmlayer.GetFilterTab();

            // The session is closed before parsing, since only the fetched text is needed from
            // here on.
            xmlayer.Logout();

            using (StringReader sr = new StringReader(row))
            {
                while ((row = sr.ReadLine()) != null)
                {
                    row = row.Trim();
                    if (row.Length > 0 && row[0] != '#' && row.IndexOf(str) != -1)
                    {
                        returnState = true;
                        break;
                    }
                }
            }
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            throw;
        }
        return returnState;
    }

    /// <summary>
    /// Rewrites the whole filter table. Each trimmed line containing str is uncommented when State
    /// is true, by dropping one leading #, or commented when State is false, by adding one; all
    /// other lines pass through trimmed. With State true, #x virus y becomes x virus y, while
    /// ##virus becomes #virus and stays inactive.
    /// </summary>
    public void SwitchState(bool State, string str)
    {
        try
        {
            string row = string.Empty;
            string result = string.Empty;

            XMLayer xmlayer = XMServer.CreateXMLayer();
            string axav;

            xmlayer.Login();
            axav = xmlayer.GetFilterTab();

            using (StringReader sr = new StringReader(axav))
            {
                while ((row = sr.ReadLine()) != null)
                {
                    row = row.Trim();
                    if (row.Length > 0 && row.IndexOf(str) != -1)
                    {
                        if (State && row[0] == '#')
                        {
                            row = row.Substring(1);
                        }
                        if (!State && row[0] != '#')
                        {
                            row = "#" + row;
                        }
                    }
                    // CRLF is appended after every line, including the last, so the original
                    // whitespace and line endings are not preserved.
                    result += row + "\r\n";
                }
            }
            // The rebuilt text replaces the server's filter table in one call; an empty table is
            // written back as an empty string.
            xmlayer.SetFilterTab(result);
            xmlayer.Logout();
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            throw;
        }
    }

    private void SetVirusFilterValues(string _name, string _path, string _command, string _return)
    {
        // Builds the INI text as one section with a comment line carrying _name and three keys.
        // Values are inserted verbatim, one per line.
        string ini = string.Format("[XMail AntiVirus Filter]\r\n; -- {0}\r\nAntivirusPath={1}\r\nAntivirusCommand={2}\r\nAntivirusReturn={3}\r\n", _name, _path, _command, _return);

        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            xmlayer.Login();
            xmlayer.SetAxavIni(ini);
            xmlayer.Logout();
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            throw;
        }
    }


    /// <summary>
    /// Get the class value from Axav.ini
    /// </summary>
    private void GetVirusFilterValues()
    {
        // Each trimmed line is matched by key prefix, case-sensitively. The rest of the line is
        // trimmed, stripped of leading = signs and trimmed again, so AntivirusPath = /usr/bin/scan
        // yields /usr/bin/scan. A key that appears twice keeps its last value, and absent keys
        // leave their fields untouched.
        string axavContents = string.Empty;
        string line = string.Empty;

        try
        {

            XMLayer xmlayer = XMServer.CreateXMLayer();
            xmlayer.Login();
            axavContents = xmlayer.GetAxavIni();

            using (StringReader sr = new StringReader(axavContents))
            {
                while ((line = sr.ReadLine()) != null)
                {
                    line = line.Trim();

                    // The length check comes first so that Substring cannot throw on lines shorter
                    // than the key.
                    if (line.Length >= 13 && line.Substring(0, 13) == "AntivirusPath")
                    {
                        xmAntiVirusInputPath.Value = line.Substring(13).Trim().TrimStart(new char[] { '=' }).Trim();
                    }

                    if (line.Length >= 16 && line.Substring(0, 16) == "AntivirusCommand")
                    {
                        xmAntiVirusInputCommand.Value = line.Substring(16).Trim().TrimStart(new char[] { '=' }).Trim();
                    }

                    if (line.Length >= 15 && line.Substring(0, 15) == "AntivirusReturn")
                    {
                        xmAntiVirusInputReturn.Value = line.Substring(15).Trim().TrimStart(new char[] { '=' }).Trim();
                    }
                }
            }

            xmlayer.Logout();
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            throw;
        }
    }

    /// <summary>
    ///  Get Anti Virus State
    /// </summary>
    /// <returns></returns>
    public bool GetAntivirusState()
    {
        // True when an active filter table line contains virus; any error from GetState propagates
        // to the caller.
        return GetState("virus");
    }

    public bool GetBayesianState()
    {
        return GetState("spam");
    }
    public void SwitchBayesianState(bool State)
    {
        SwitchState(State, "spam");
    }

    public void SwitchAntivirusState(bool State)
    {
        SwitchState(State, "virus");
    }
}
