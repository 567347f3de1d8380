public partial class subadmins_management
{
    protected global::System.Web.UI.WebControls.PlaceHolder PlaceHolderToolbar;
    protected global::System.Web.UI.WebControls.Literal LiteralSearchOn;
    protected global::System.Web.UI.WebControls.Literal LiteralContactsGroups;
    protected global::System.Web.UI.WebControls.Literal LiteralContactsViewer_1;
    protected global::System.Web.UI.WebControls.Literal LiteralContactsViewer_2;
}
