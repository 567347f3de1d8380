/*
 * Serves the admin-panel page for the license key plugin. Only a super administrator may load it.
 * Loading it warns when the trial key has four or fewer days left. The page body is filled with
 * the licensekey-settings.ascx user control. The constructor registers the plugin ID, the host
 * calls CanLoadPlugin and InitPlugin, and Page_Load then picks the screen from the mode query
 * value.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using CheckKey;
using System.Text;
using System.IO;
using WebMail;


public partial class PlugIns_LicenseKey_main : AdminPanelMainPlugin
{
    public enum CommonScreen : int { License = 2 }

    protected CommonScreen _selectedScreen = CommonScreen.License;

    
    protected PlugIns_LicenseKey_main()
    {
        this.SetPluginID("LicenseKey");
    }

    public override bool CanLoadPlugin()
    {
        return AdminPanelUtils.IsSuperAdmin(Session, (this.Page as DefaultPage).Settings);
    }

    public override void InitPlugin()
    {
        AdminPanelSettings adminSettings = (this.Page as DefaultPage).Settings;
        int tmp = WebMail.Utils.GetTrialDaysLeft(adminSettings.LicenseKey);
        // The warning shows only when GetTrialDaysLeft falls in the range 0 to 4 and the
        // WebMailLite plugin is not installed; for example 3 days left shows it, while 5 or -1
        // does not.
        if (tmp <= 4 && tmp >= 0 && !Plugin.IsPluginExist("WebMailLite", adminSettings))
        {
            // When a file named cs exists three directories above the page, the warning is shown
            // as plain text without a purchase link.
            if (File.Exists(Path.Combine(Page.MapPath("..\\..\\..\\"), "cs")))
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, "Your evaluation period is about to expire.");
            }
            else
            {
                StringBuilder str2 = new StringBuilder("Your evaluation period is about to expire. You can ");
                // Which purchase link is appended depends on whether the Server plugin is
                // installed.
                if (Plugin.IsPluginExist("Server", adminSettings))
                {
                    str2.Append("<a href=\"http://www.allavo.example/purchase/xmail-server-pro\" target=\"_blank\">purchase AllaVo XMail Server Pro here</a>.</div>");
                }
                else
                {
                    str2.Append("<a href=\"http://www.allavo.example/purchase/webmail-pro\" target=\"_blank\">purchase AllaVo WebMail Pro here</a>.</div>");
                }
                AdminPanelUtils.SetPageErrorMessage(this.Page, str2.ToString());
            }
        }
    }

    protected void Page_Load(object sender, EventArgs e)
	{
        // A missing or empty mode falls back to license, the only mode handled; any other value
        // leaves the content area empty.
        string mode = !String.IsNullOrEmpty(Request.QueryString["mode"]) ? Request.QueryString["mode"] : "license";
        
		if (mode == "license")
		{	
			_selectedScreen = CommonScreen.License;

			Control control = LoadControl("licensekey-settings.ascx");

			if (control != null)
				this.ContentPlaceHolder.Controls.Add(control);
		}
	}
}
