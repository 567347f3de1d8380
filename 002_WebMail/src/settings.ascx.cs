/*
 * Handles the license key form in the admin panel. Page_Load shows the stored key or takes the
 * posted one, and sets the warning text and the trial-key link. SaveSettings stores the posted key
 * in the admin settings, and also in the WebMail settings when the WebMail plugin is installed. A
 * key that passes ValidationLicenseKey also updates users for its license count and redirects
 * onward; an empty or invalid key is still saved but sends the user back to the license page.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using WebMail;
using WebMailPro;
using CheckKey;


public partial class PlugIns_Security_licensekey_settings : System.Web.UI.UserControl
{
	/// <summary>
	/// Holds the key shown in the form: the stored key on first load, the posted one on postback.
	/// </summary>
	protected string licenseKey = "";
	
	protected bool _isWebMailExist;
	protected bool _isServerExist;
	
    protected void Page_Load(object sender, EventArgs e)
    {
		AdminPanelSettings adminSettings = (this.Page as DefaultPage).Settings;
    	_isWebMailExist = Plugin.IsPluginExist("WebMail", (this.Page as DefaultPage).Settings);
    	_isServerExist = Plugin.IsPluginExist("Server", (this.Page as DefaultPage).Settings);
		
		errorLicenseKeyLabelID.InnerText = "";

		// The target of the trial-key link depends on whether the Server plugin is installed.
		if ( _isServerExist )
		{
			GetLicenseUrl.NavigateUrl = "http://www.allavo.example/download/get-trial-key?productid=41"; 
		}
		else
		{
			GetLicenseUrl.NavigateUrl = "http://www.allavo.example/download/get-trial-key?productid=17"; 
		}
		
        if (!IsPostBack)
		{
			this.licenseKey = adminSettings.LicenseKey;
			
			// An empty stored key shows a prompt and the trial-key link; an invalid one shows an
			// error and hides the link.
			if (licenseKey.Length == 0)
			{
				this.errorLicenseKeyLabelID.InnerText = "Please specify trial or permanent license key here.";
				this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = true;
				return;
			}

			if (!AdminPanelUtils.ValidationLicenseKey(licenseKey))
			{
				this.errorLicenseKeyLabelID.InnerText = "License Key is invalid";
				this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = false;
				return;
			}
			
		}
		else
		{
			// On postback, the posted text replaces the shown key; an empty post clears it and
			// shows a warning.
			if(Request.Form["txtLicenseKey"].Length > 0)
			{
				licenseKey = Request.Form["txtLicenseKey"].ToString();
			}
			else
			{
				licenseKey = "";
				this.errorLicenseKeyLabelID.InnerText = "Warning: License Key is empty";
				this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = true;
			}
		}
	}

	protected void SaveSettings(object sender, System.EventArgs e)
	{
		bool ValidationResult = false;
		try
		{
			AdminPanelSettings adminSettings = (this.Page as DefaultPage).Settings;
            
			string tmp_licString = Request.Form["txtLicenseKey"] == null ? string.Empty : Request.Form["txtLicenseKey"];
			string tmp_licString2 = tmp_licString;
			
			tmp_licString2 = tmp_licString;
            // An empty key is stored as given and counts as invalid. A non-empty invalid key is
            // stored too, after the error text is set.
            if(string.IsNullOrEmpty(tmp_licString2))
            {
                adminSettings.LicenseKey = tmp_licString;
                ValidationResult = false;
            }
            else
            {
                if( AdminPanelUtils.ValidationLicenseKey(tmp_licString2) )
                    ValidationResult = true;
                else
                {
                    this.errorLicenseKeyLabelID.InnerText = "License Key is invalid";
                    this.errorLicenseKeyLabelID.Style.Add("color", "red");
                    this.GetLicenseUrl.Visible = false;
                    ValidationResult = false;
                }
                
                adminSettings.LicenseKey = tmp_licString;
            }
			
			if (_isWebMailExist)
			{
				WebMail.WebmailSettings settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
			
				settings.LicenseKey = tmp_licString;

				settings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());
				// Removing the cached webmail_settings application entry keeps the old key from
				// being served from that cache.
				Context.Application.Remove("webmail_settings");
			}


			adminSettings.Save();

			AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");

			// Only a valid key reaches the user update. A failure there is shown and logged but
			// does not stop the redirect. Passing false to Redirect lets the page finish instead
			// of ending the response.
			if (ValidationResult)
			{
				Key k = new Key(tmp_licString);

				int licensesNum = WebMail.Utils.GetLicensesNum(tmp_licString);
                
				try
				{
                    User.UpdateUsersByLicences(licensesNum);
				}
				catch(Exception ex)
				{
					AdminPanelUtils.SetPageErrorMessage(this.Page, ex.InnerException != null ? ex.InnerException.Message : ex.Message);
					Log.WriteException(ex);
				}

				if (_isWebMailExist)
				{
					Response.Redirect("default.aspx?plugin=WebMail&mode=db", false);
				}
				else
				{
					Response.Redirect("default.aspx", false);
				}
			}
			else
				Response.Redirect("default.aspx?plugin=LicenseKey", false);
          
		}
		catch(Exception ex)
		{
			// Any other failure keeps the user on the page and shows the inner exception's message
			// when there is one, otherwise the exception's own message.
			Log.WriteException(ex);

			AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!: " + (ex.InnerException != null ? ex.InnerException.Message : ex.Message));
		}
	}
	
}
