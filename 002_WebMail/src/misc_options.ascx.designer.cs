public partial class PlugIns_Server_Controls_misc_options
{
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_FingerProto;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_FingerPort;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_FingerPort;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_MaxMTAOps;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_MaxMTAOps;
    protected global::System.Web.UI.HtmlControls.HtmlInputRadioButton SmartDnsHostDefaultRadioID;
    protected global::System.Web.UI.HtmlControls.HtmlInputRadioButton SmartDnsHostCustomRadioID;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_SmartDNSHost;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_SmtpMinDiskSpace;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_SmtpMinDiskSpace;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_SmtpMinVirtMemSpace;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_SmtpMinVirtMemSpace;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_Pop3MinVirtMemSpace;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_Pop3MinVirtMemSpace;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_FetchHdrTags;
    protected global::System.Web.UI.HtmlControls.HtmlInputRadioButton FetchHeaderTagsDefaultRadioID;
    protected global::System.Web.UI.HtmlControls.HtmlInputRadioButton FetchHeaderTagsCustomRadioID;
    protected global::System.Web.UI.HtmlControls.HtmlInputText var_FetchHdrTags;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox check_ReceivedHdrType;
    protected global::System.Web.UI.HtmlControls.HtmlSelect var_ReceivedHdrType;
    protected global::System.Web.UI.HtmlControls.HtmlInputCheckBox box_DisableEmitAuthUser;
}
