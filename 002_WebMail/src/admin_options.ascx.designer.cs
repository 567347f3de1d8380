public partial class PlugIns_Server_Controls_admin_options
{
    protected global::System.Web.UI.WebControls.HiddenField hidCurrentAccount;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_DisplayAdvancedOptions;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_PostMaster;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_PostMaster;
    protected global::System.Web.UI.HtmlControls.HtmlInputText textAdmName;
    protected global::System.Web.UI.HtmlControls.HtmlInputPassword textAdmPassword;
    protected global::System.Web.UI.WebControls.Button btnAddAcct;
    protected global::System.Web.UI.WebControls.ListBox AccountsListDDL;
    protected global::System.Web.UI.WebControls.Button btnDelAcct;
    protected global::System.Web.UI.HtmlControls.HtmlInputPassword txtNewPassword;
    protected global::System.Web.UI.HtmlControls.HtmlInputPassword txtNewPassword2;
    protected global::System.Web.UI.WebControls.Button btnNewPass;
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl divAdvanced;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_ControlProto;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_ControlPort;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_ControlPort;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_ControlPortSSL;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_ControlPortSSL;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_EnableCTRL_TLS;
}
