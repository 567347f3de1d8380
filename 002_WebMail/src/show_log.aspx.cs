/*
 * Serves the mail server's log file as HTML-encoded text in the public log field, which the page
 * markup displays. The log is loaded only on the first GET request, and mode=part loads a bounded
 * tail instead of the whole file.
 */
using System;
using System.Text;
using System.Web;
using System.IO;
using System.Web.UI;
using System.Web.UI.HtmlControls;

using WebMail;

public class show_log_services : System.Web.UI.Page
{
    protected HtmlHead Head1;

    #region Private variables.

	public string log = string.Empty;

    #endregion
	

    #region Html events.

	protected void Page_Load(object sender, EventArgs e)
	{
        string mode = string.Empty;
        if (!string.IsNullOrEmpty(Request.QueryString["mode"]))
        {
            mode = Request.QueryString["mode"];
        }

		if(!Page.IsPostBack)
		{
            switch(mode)
            {
                case "part":
                    ShowLogPartial();
                    break;

                default:
                    ShowLog();
                    break;
            }
		}
	}

	#endregion

	#region Show log in browser.

	protected void ShowLog()
	{
		string logPath = Utils.GetLogFilePath();
        log = HttpUtility.HtmlEncode(Utils.LoadFromFile(logPath, Encoding.Default));
	}
	#endregion

    #region Show log partial in browser.
    protected void ShowLogPartial()
    {
        string logPath = Utils.GetLogFilePath();
        FileInfo logFileInfo = new FileInfo(logPath);
        if (logFileInfo.Exists)
        {
            // For files longer than 51200, the read starts 51200 before the end, so a file of
            // length 80000 starts at 28800; smaller files are read from 0. A missing file leaves
            // log empty.
            log = (logFileInfo.Length > 51200)
                      ? Utils.LoadFromFile(logPath, Encoding.Default, (int)logFileInfo.Length - 51200, 51200)
                      : Utils.LoadFromFile(logPath, Encoding.Default, 0, 51200);
        }
        log = HttpUtility.HtmlEncode(log);
    }
    #endregion
}
