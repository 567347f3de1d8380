public partial class imap4_options
{
    protected global::System.Web.UI.HtmlControls.HtmlInputHidden var_Imap4_DLL;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_Imap4Proto;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_Imap4Port;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_Imap4Port;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_Imap4PortSSL;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_Imap4PortSSL;
}
