public partial class PlugIns_Security_licensekey_settings
{
    protected global::System.Web.UI.HtmlControls.HtmlGenericControl errorLicenseKeyLabelID;
    protected global::System.Web.UI.WebControls.HyperLink GetLicenseUrl;
}
