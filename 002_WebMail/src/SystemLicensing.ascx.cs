/*
 * Shows and saves the license key for the admin panel. Page_Load hides the licensing table when
 * the database check fails. It takes the key from stored settings on first load, or from the
 * posted text box on postback, and builds a Key from it to fill the user count and limit strings
 * and any warning. SaveSettings saves the text box value into fresh Settings and clears the cached
 * application copy. If the key passed validation, it also updates users by the license count, then
 * redirects back to licensing mode.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Linq;
using WebMail;
using CheckKey;

public class SystemLicensing : System.Web.UI.UserControl
{
	protected HtmlTable tbl_licensing;
	protected HtmlInputText txtLicenseKey;
	protected HtmlTableRow trLicenseKeyLabelID;
	protected HtmlGenericControl errorLicenseKeyLabelID;
	protected HyperLink GetLicenseUrl;
	protected Button SaveButton;

	/// <summary>
	/// These are recomputed on every Page_Load, so none of them carries a value between requests.
	/// </summary>
	protected string licenseKey = "";
	protected string curNumUsers = "";
	protected string UsrNumLimit = "";
	protected void Page_Load(object sender, EventArgs e)
	{
		if (AdminPanelUtils.CheckDB())
		{
			this.tbl_licensing.Visible = true;
		}
		else
		{
			tbl_licensing.Visible = false;
			AdminPanelUtils.SetPageErrorMessage(this.Page, "<b>Database is not configured</b>. <br />Before creating domains and users, you need to configure database connection first. <br />Please navigate WebMail / Database Settings and configure database connection there.");
		}

		// The message is cleared first, and each later check overwrites it, so the last failing
		// check wins.
		this.errorLicenseKeyLabelID.InnerText = "";
		trLicenseKeyLabelID.Visible = false;

		Settings settings = new SettingsCreator().Create();
		this.GetLicenseUrl.NavigateUrl = "http://www.vendor.example/download/get-trial-key?productid=17";
		// On postback the posted box wins over the stored key, so an unsaved edit is still checked
		// and shown.
		if (!this.Page.IsPostBack)
		{
			licenseKey = settings.Common.LicenseKey;
			if (licenseKey.Length == 0)
			{
				trLicenseKeyLabelID.Visible = true;
				this.errorLicenseKeyLabelID.InnerText = "Please specify trial or permanent license key here.";
                this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = true;

			}
            
		}
		else
		{
			if (this.txtLicenseKey.Value.Length > 0)
			{
				licenseKey = this.txtLicenseKey.Value;
			}
			else
			{
				licenseKey = "";
				trLicenseKeyLabelID.Visible = true;
				this.errorLicenseKeyLabelID.InnerText = "Warning: License Key is empty";
                this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = true;
			}
            
		}
		// Writes the evaluated key back so the box always matches what was checked, empty
		// included.
		this.txtLicenseKey.Value = licenseKey;
		curNumUsers = User.GetUsersCountNotDel().ToString();
		// A count of -1 is shown as "Invalid" instead of a number.
		if (curNumUsers == "-1")
		{
			curNumUsers = "Invalid";
		}
		CheckKey.Key key = new Key(licenseKey);
		// Trial is checked before limit type; a non-trial key with a finite limit of 50 shows
		// "50".
		if (key.IsValid)
		{
			//Users Amount
			if (key.IsTrial)
			{
				UsrNumLimit = "Trial";
			}
			else if (key.LimitType == LimitType.Unlimited)
			{
				UsrNumLimit = "Unlim";
			}
			else
			{
				UsrNumLimit = key.LimitsCount.ToString();
			}

			if (key.Status == LicenseStatus.Expired)
			{
				trLicenseKeyLabelID.Visible = true;
				this.errorLicenseKeyLabelID.InnerText = "License Key tiral period has expired!";
                this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = true;
			}
		}
		else
		{
			UsrNumLimit = "Invalid";
			trLicenseKeyLabelID.Visible = true;
			this.errorLicenseKeyLabelID.InnerText = "License Key is invalid";
            this.errorLicenseKeyLabelID.Style.Add("color", "red");
			this.GetLicenseUrl.Visible = true;
		}
		// This runs whether or not the key was valid and overrides the limit text and message set
		// above.
		if (!key.IsVersionValid())
		{
			UsrNumLimit = "Invalid";
			trLicenseKeyLabelID.Visible = true;
			this.errorLicenseKeyLabelID.InnerText = "This license key is outdated, please contact us to upgrade your license key";
            this.errorLicenseKeyLabelID.Style.Add("color", "red");
			this.GetLicenseUrl.Visible = true;
		}
	}

	protected void SaveSettings(object sender, System.EventArgs e)
	{
		bool isUsersChanged = false;
		try
		{
			// This holds the newly posted key, not the stored one.
			string oldLicenseKey = this.txtLicenseKey.Value ?? string.Empty;
			if (string.IsNullOrEmpty(oldLicenseKey))
			{
				isUsersChanged = false;
			}
			else if (!AdminPanelUtils.ValidationLicenseKey(oldLicenseKey))
			{
				trLicenseKeyLabelID.Visible = true;
				this.errorLicenseKeyLabelID.InnerText = "License Key is invalid";
                this.errorLicenseKeyLabelID.Style.Add("color", "red");
				this.GetLicenseUrl.Visible = false;
				isUsersChanged = false;
			}
			else isUsersChanged = true;
			// An empty or failing key is still saved; only the user update below is skipped.
			Settings settings = new SettingsCreator().Create();
			settings.Common.LicenseKey = oldLicenseKey;

            settings.Save(AdminPanelUtils.GetWebMailDataFolder());
			// Dropping the cached entry makes later reads load the saved settings again.
			this.Context.Application.Remove("webmail_settings");
			AdminPanelUtils.SetPageReportMessage(this.Page, "Save successful!");
			if (isUsersChanged)
			{
				CheckKey.Key key = new Key(oldLicenseKey);
                int usersCount = Utils.GetLicensesNum(oldLicenseKey);
				try
				{
					// A failed update is logged and reported but does not stop the redirect.
					User.UpdateUsersByLicences(usersCount);
				}
				catch (Exception updateUsrEx)
				{
					AdminPanelUtils.SetPageErrorMessage(this.Page, updateUsrEx.InnerException != null ? updateUsrEx.InnerException.Message : updateUsrEx.Message);
					Log.WriteException(updateUsrEx);
				}
				// Passing false keeps the response running, so no abort exception reaches the
				// outer catch.
				Response.Redirect("default.aspx?mid=system&mode=licensing", false);
			}
			else
			{
				Response.Redirect("default.aspx?mid=system&mode=licensing", false);
			}

		} catch (Exception ex)
		{
			// Any failure in creating, saving or redirecting ends here, and the page stays with
			// the error shown.
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(this.Page, "Save unsuccessful!: " + (ex.InnerException != null ? ex.InnerException.Message : ex.Message));
		}
	}

}
