public partial class PlugIns_Server_Controls_mail_domains_options
{
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_RootDomain;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_RootDomain;
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl divAdvanced;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_HeloDomain;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_HeloDomain;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_SmtpServerDomain;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_SmtpServerDomain;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_POP3Domain;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_POP3Domain;
}
