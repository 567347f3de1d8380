/*
 * Lets an administrator switch web mail logging on or off and clear the log file. On the first
 * request Page_Load fills the checkbox from stored settings and the path box from the current log
 * location, while postbacks keep the posted values. Save and clear each report success or failure
 * through the page's message helpers and log any exception.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using WebMail;

public partial class ServicesLogging : System.Web.UI.UserControl
{
    protected System.Web.UI.HtmlControls.HtmlInputCheckBox intEnableLogging;
    protected System.Web.UI.HtmlControls.HtmlInputText txtPathForLog;
    protected System.Web.UI.HtmlControls.HtmlInputButton ShowAllLogButton;
    protected System.Web.UI.HtmlControls.HtmlInputButton ShowPartialLogButton;
    protected System.Web.UI.HtmlControls.HtmlInputButton ClearLogButton;
    protected System.Web.UI.WebControls.Button SaveButton;

    public string curmoduleID = "Services";

    protected void Page_Load(object sender, System.EventArgs e)
    {
        // Settings are reread from the data folder on every request, including postbacks, though
        // only the first request uses them here.
        Settings webMailSettings = new Settings().CreateInstance(AdminPanelUtils.GetWebMailDataFolder());
        if (!this.Page.IsPostBack)
        {
            string logFilePath = Utils.GetLogFilePath();

            intEnableLogging.Checked = webMailSettings.Common.EnableLogging;
            // The path comes from Utils rather than from the settings object and is display only;
            // saving never writes it back.
            txtPathForLog.Value = logFilePath;
        }
        else
        {
            Trace.Write("Debug settings is postback");
        }
    }

    override protected void OnInit(EventArgs e)
    {
        //
        // CODEGEN: This call is required by the ASP.NET Web Form Designer.
        //
        InitializeComponent();
        base.OnInit(e);
    }
	
    /// <summary>
    ///		Required method for Designer support - do not modify
    ///		the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
    }

    protected void SaveButton_Click(object sender, EventArgs e)
    {
        try
        {
            // A fresh settings instance is loaded so only EnableLogging changes; every other
            // stored value is saved back exactly as read.
            Settings webMailSettings = new Settings().CreateInstance(AdminPanelUtils.GetWebMailDataFolder());

            webMailSettings.Common.EnableLogging = intEnableLogging.Checked;

            webMailSettings.Save(AdminPanelUtils.GetWebMailDataFolder());

            // Once the file is written, the application-wide "webmail_settings" entry is removed
            // so the copy held there does not outlive the saved change.
            this.Context.Application.Remove("webmail_settings");
            AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");
        }
        catch (Exception objError)
        {
            Log.WriteException(objError);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!");
        }
    }

    protected void ClearLogButton_ServerClick(object sender, EventArgs e)
    {
        try
        {
            Utils.ClearLog();
            AdminPanelUtils.SetPageReportMessage(this.Page, "Log clear successful!");
        }
        catch (Exception objError)
        {
            Log.WriteException(objError);
            AdminPanelUtils.SetPageErrorMessage(this.Page, "Log clear error!");
        }
    }
}
