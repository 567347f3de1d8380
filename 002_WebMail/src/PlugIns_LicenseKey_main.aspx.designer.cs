public partial class PlugIns_LicenseKey_main
{
    protected global::System.Web.UI.WebControls.PlaceHolder ContentPlaceHolder;
}
