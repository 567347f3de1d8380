public partial class PlugIns_Server_Controls_errors_options
{
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_ErrorsAdmin;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_ErrorsAdmin;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_TempErrorsAdmin;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_TempErrorsAdmin;
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl divAdvanced;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_NotifyMsgLinesExtra;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_NotifyMsgLinesExtra;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_NotifySendLogToSender;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_SMTP_MaxErrors;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_SMTP_MaxErrors;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_CustomSMTPMessage;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_CustomSMTPMessage;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_CustMapsList;
    protected global::System.Web.UI.HtmlControls.HtmlInputRadioButton CustMapsListDefaultRadioID;
    protected global::System.Web.UI.HtmlControls.HtmlInputRadioButton CustMapsListCustomRadioID;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_CustMapsList;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_NotifyTryPattern;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_NotifyTryPattern;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_Pop3SyncErrorAccount;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_Pop3SyncErrorAccount;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_RemoveSpoolErrors;
}
