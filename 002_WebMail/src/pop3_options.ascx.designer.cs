public partial class PlugIns_Server_Controls_pop3_options
{
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_Pop3Proto;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_Pop3Port;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_Pop3Port;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_Pop3PortSSL;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_Pop3PortSSL;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_EnablePOP3_TLS;
}
