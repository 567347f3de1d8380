public partial class PlugIns_Server_Controls_logging_options
{
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogGLOBAL;
    protected global::System.Web.UI.WebControls.HiddenField HiddenField1;
    protected global::System.Web.UI.WebControls.Button GLOBAL_GetLastLog;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogSMTP;
    protected global::System.Web.UI.WebControls.HiddenField SSL_ErrorLog;
    protected global::System.Web.UI.WebControls.Button SMTP_GetLastLog;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogPOP3;
    protected global::System.Web.UI.WebControls.HiddenField PSL_ErrorLog;
    protected global::System.Web.UI.WebControls.Button POP3_GetLastLog;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_Pop3LogPasswd;
    protected global::System.Web.UI.HtmlControls.HtmlTableRow trLogIMAP4;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogIMAP4;
    protected global::System.Web.UI.WebControls.HiddenField ISL_ErrorLog;
    protected global::System.Web.UI.WebControls.Button IMAP4_GetLastLog;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogCTRL;
    protected global::System.Web.UI.WebControls.HiddenField ASL_ErrorLog;
    protected global::System.Web.UI.WebControls.Button CTRL_GetLastLog;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogLMAIL;
    protected global::System.Web.UI.WebControls.HiddenField LSL_ErrorLog;
    protected global::System.Web.UI.WebControls.Button LMAIL_GetLastLog;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_LogSMAIL;
    protected global::System.Web.UI.WebControls.HiddenField LMSL_ErrorLog;
    protected global::System.Web.UI.WebControls.Button SMAIL_GetLastLog;
}
