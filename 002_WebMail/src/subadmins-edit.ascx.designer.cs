public partial class PlugIns_Subadmins_subadmins_edit
{
    protected global::System.Web.UI.HtmlControls.HtmlInputText textSubAdminLogin;
    protected global::System.Web.UI.WebControls.TextBox textSubAdminPassword;
    protected global::System.Web.UI.HtmlControls.HtmlInputText textDescription;
    protected global::System.Web.UI.WebControls.ListBox selDomains;
}
