/*
 * Serves today's mail server log for one service as plain text to an authenticated session.
 * Page_Load checks the AUTH session entry, reads the mode query value and hands off to one fetcher
 * per service. Each fetcher opens an XMLayer session and lists the logs folder for files named
 * with the service prefix and the current local date. It then picks the last name via
 * getLastLogName and downloads that file. Failures are written to the WebMail log, and for most
 * fetchers the exception message becomes the response body.
 */
using System;
using System.Collections;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text.RegularExpressions;
using System.IO;

using XMailAdminProxy;
using WebMail;

public class PlugIns_Server_Log : System.Web.UI.Page
{
//Error message declartion
    protected string ErrorPrefix="Error on server side - Code:";
    protected void Page_Load(object sender, EventArgs e)
    {
        // The body is raw log text, so the content type is set before any write, including the
        // authentication failure message.
        this.Page.Response.AddHeader("Content-Type", "text/plain");
        // Any non-null AUTH value passes; the value itself is not inspected here.
        if (Session["AUTH"] == null)
        {
            Response.Write("Authentication failed");
            return;
        }
        string serviceName = Request.QueryString["mode"];
        // Mode values map to file prefixes: global reads xmail-, axms reads ctrl-, and the rest
        // use their own name. A missing or unrecognised mode matches no case and leaves the body
        // empty.
        switch(serviceName)
        {
            case "global":
                Response.Write(GetGLOBAL_SessionLogging());
                break;
            case "smtp":
                Response.Write(GetSMTP_SessionLogging());
                break;
            case "pop3":
                Response.Write(GetPOP3_SessionLogging());
                break;
            case "imap4":
                Response.Write(GetIMAP4_SessionLogging());
                break;
            case "axms":
                Response.Write(GetAXMS_CTRL_SessionLogging());
                break;
            case "lmail":
                Response.Write(GetLMAIL_SessionLogging());
                break;
            case "smail":
                Response.Write(GetSMAIL_SessionLogging());
                break;
        }
    }

    /// <summary>
    /// Parses a ListFiles reply and returns the last listed file name, or an empty string when the
    /// reply lists none.
    /// </summary>
    protected string getLastLogName(string fileList)
    {
        string returnValue = "";
        try
        {
            System.Collections.ArrayList logList = new System.Collections.ArrayList();
            string _row;
            using (StringReader sr = new StringReader(fileList))
            {
                // Reading stops at a line holding only a dot, which ends the listing; any lines
                // after it are ignored.
                while ((_row = sr.ReadLine()) != null)
                {
                    _row = _row.Trim();
                    if (_row == ".") break;
                    Regex re = new Regex(@"\s+");
                    // Each row is split on runs of whitespace and only the first field is kept,
                    // with surrounding double quotes removed. For a row "a.log"   512 the stored
                    // name is a.log.
                    string[] result = re.Split(_row);
                    logList.Add(result[0].Trim('"'));
                }
            }
            if (logList.Count == 0)
            {
                returnValue = "";
            }
            else
            {
                // The last entry is taken as it stands, so which file wins depends on the order
                // the server lists them in; no sorting happens here.
                returnValue = (string)logList[logList.Count - 1];
            }

        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            // On failure the exception message is returned in place of a file name.
            return e.Message;
        }

        return returnValue;
    }
    
    protected string GetSMTP_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string fileName;

            xmlayer.Login();
            // The pattern uses DateTime.Now in yyyyMMdd form, so only files from the web server's
            // current local date match. Right after midnight, the previous day's logs are no
            // longer found.
            fileName = getLastLogName(xmlayer.ListFiles("logs", "smtp-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            // An empty name means no file matched, and the literal No Log is returned instead of a
            // file body. The fetched path is relative to the server's logs folder.
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) :
                "No Log";
            xmlayer.Logout();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            // The exception message becomes the response text, so the caller sees why no log came
            // back.
            return ex.Message;
        }
        return returnValue;
    }

    protected string GetGLOBAL_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string fileName;

            xmlayer.Login();
            fileName = getLastLogName(xmlayer.ListFiles("logs", "xmail-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) :
                "No Log";
            xmlayer.Logout();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            return ex.Message;
        }
        return returnValue;
    }
    protected string GetPOP3_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();

            xmlayer.Login();

            string fileName;
            fileName = getLastLogName(xmlayer.ListFiles("logs", "pop3-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) :
                "No Log";                
            xmlayer.Logout();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            return ex.Message;
        }
        return returnValue;
    }

    protected string GetIMAP4_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string fileName;

            xmlayer.Login();
            fileName = getLastLogName(xmlayer.ListFiles("logs", "imap4-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) :
                "No Log";                
            xmlayer.Logout();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            return ex.Message;
        }
        return returnValue;
    }
    protected string GetAXMS_CTRL_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string fileName;
            xmlayer.Login();
            fileName = getLastLogName(xmlayer.ListFiles("logs", "ctrl-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) :
                "No Log";
            xmlayer.Logout();
        }
        catch (Exception e)
        {
            WebMail.Log.WriteException(e);
            // Unlike the other fetchers, this one reports the failure through the page error
            // message and returns the empty string, so the response body is empty.
            AdminPanelUtils.SetPageErrorMessage(this.Page, e.Message);
        }
        return returnValue;
    }

    protected string GetLMAIL_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string fileName;

            xmlayer.Login();
            fileName = getLastLogName(xmlayer.ListFiles("logs", "lmail-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) : 
                "No Log";                
            xmlayer.Logout();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            return ex.Message;
        }
        return returnValue;
    }
    protected string GetSMAIL_SessionLogging()
    {
        string returnValue = "";
        try
        {
            XMLayer xmlayer = XMServer.CreateXMLayer();
            string fileName;

            xmlayer.Login();
            fileName = getLastLogName(xmlayer.ListFiles("logs", "smail-" + DateTime.Now.ToString("yyyyMMdd") + "*"));
            returnValue = fileName != "" ? xmlayer.GetConfigFile("logs/" + fileName) :
                "No Log";               
            xmlayer.Logout();
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            return ex.Message;
        }
        return returnValue;
    }
}
