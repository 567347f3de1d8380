/*
 * Hosts the subadmin management pages in the admin panel. CanLoadPlugin admits only a super admin,
 * and also needs either the WebMailLite plugin folder or a valid license key. Page_Load first
 * checks that the database settings are filled in, and adds nothing if they are not. Otherwise it
 * puts the subadmins_management list into ContentPlaceHolder and nests a detail control, chosen by
 * the mode query value, into the list's PlaceHolderDomain. On postback it acts on the list's
 * HFAction, HFValue and HFPageInfo fields. Sort, direction, search text and page number live in
 * the session, shared with the list control.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

using WebMail;

public partial class PlugIns_Subadmins_main : AdminPanelMainPlugin
{
	protected PlaceHolder ContentPlaceHolder;

	protected PlugIns_Subadmins_main()
	{
		SetPluginID("Subadmins");
	}

	/// <summary>
	/// Returns true only for a super admin, and the license key is checked only when no WebMailLite
	/// plugin exists under this control's folder; for example, WebMailLite present with a
	/// non-super-admin session gives false.
	/// </summary>
	public override bool CanLoadPlugin()
	{
		bool retVal = false;
		if (Plugin.IsPluginExist(this.MapPath("."), "WebMailLite"))
		{
			retVal = true;
		}
		else
		{
			retVal = AdminPanelUtils.ValidationLicenseKey((this.Page as DefaultPage).Settings.LicenseKey);
		}

		return retVal && AdminPanelUtils.IsSuperAdmin(Session, (this.Page as DefaultPage).Settings);
	}

	protected void Page_Load(object sender, System.EventArgs e)
	{
        // _isParams stays true unless the branch for the configured connection mode finds its
        // required value blank; database types not named in the switch count as configured.
        Boolean _isParams = true;
        WebmailSettings _settings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
        if (!_settings.UseCustomConnectionString)
        {
            switch (_settings.DbType)
            {
                case SupportedDatabase.MsSqlServer:
                case SupportedDatabase.MySql:
                    // For SQL Server and MySQL, settings count as missing only when both DSN and
                    // login are blank; either one alone is enough to go on.
                    if (String.IsNullOrEmpty(_settings.DbDsn.Trim()) &&
                        String.IsNullOrEmpty(_settings.DbLogin.Trim()))
                    {
                        _isParams = false;
                    }
                    break;
                case SupportedDatabase.MsAccess:
                    if (String.IsNullOrEmpty(_settings.DbPathToMdb.Trim()))
                    {
                        _isParams = false;
                    }
                    break;
            }
        }
        else
        {
            if (String.IsNullOrEmpty(_settings.DbCustomConnectionString.Trim()))
            {
                _isParams = false;
            }
        }
        if (_isParams)
        {
            // Without a mode value the default subadmins matches no case below, so only the list
            // is shown.
            string mode = !String.IsNullOrEmpty(Request.QueryString["mode"]) ? Request.QueryString["mode"] : "subadmins";

            subadmins_management subManager = LoadControl("subadmins.ascx") as subadmins_management;
            if (subManager != null)
            {
                string _asc = Request.QueryString["asc"];
                if (!String.IsNullOrEmpty(_asc))
                {
                    // The comparison ignores case, so asc=TRUE and asc=true both give ascending
                    // and any other value gives descending; the result is stored in the session
                    // through the Asc property.
                    subManager.Asc = String.Compare(_asc, "true", true, System.Globalization.CultureInfo.InvariantCulture) == 0 ? true : false;
                }
                string _order = Request.QueryString["order"];
                if (!String.IsNullOrEmpty(_order))
                {
                    subManager.OrderBy = _order;
                }

                this.ContentPlaceHolder.Controls.Add(subManager);
            }
            Control detailControl;
            // new and edit both nest the edit form, while view_subadmin nests domain-edit.ascx;
            // edit and view_subadmin need a uid value and add nothing without it.
            switch (mode)
            {
                case "new":
                    detailControl = this.LoadControl("subadmins-edit.ascx");
                    if (detailControl != null)
                    {
                        subManager.FindControl("PlaceHolderDomain").Controls.Add(detailControl);
                    }
                    break;
                case "edit":
                    string subUID = Request.QueryString["uid"];
                    if (!String.IsNullOrEmpty(subUID))
                    {
                        detailControl = this.LoadControl("subadmins-edit.ascx");
                        if (detailControl != null)
                        {
                            subManager.FindControl("PlaceHolderDomain").Controls.Add(detailControl);
                        }
                    }
                    break;
                case "view_subadmin":
                    string uid = Request.QueryString["uid"];
                    if (!String.IsNullOrEmpty(uid))
                    {
                        detailControl = this.LoadControl("domain-edit.ascx");
                        if (detailControl != null)
                        {
                            subManager.FindControl("PlaceHolderDomain").Controls.Add(detailControl);
                        }
                    }
                    break;
                case "close_search":
                    // Clears the stored search text and reloads the plain list; passing false to
                    // Redirect lets the rest of this handler run.
                    AdminPanelUtils.SaveState("wm_adm_sadm_condition", null, this.Page.Session);
                    Response.Redirect(String.Format("default.aspx?mode=subadmins"), false);
                    break;
            }

            if (this.Page.IsPostBack)
            {
                // save page state
                AdminPanelUtils.SaveState("Page", Request[subManager.FindControl("HFPageInfo").UniqueID].ToString(), this.Page.Session);

                // command: sort, search, delete
                string subAction = Request[subManager.FindControl("HFAction").UniqueID].ToString();
                string subValue = Request[subManager.FindControl("HFValue").UniqueID].ToString();

                // HFAction names the command and HFValue carries its argument: a column for sort,
                // the text for search, a comma-separated ID list for delete.
                switch (subAction)
                {
                    case "sort":
                        if (subValue != "")
                        {
                            bool isAsc = true;
                            AdminPanelUtils.SaveState("wm_adm_sadm_order", subValue, this.Page.Session);
                            // Every sort command flips the stored direction, whatever the column;
                            // with nothing stored the first sort gives descending, since isAsc
                            // starts true.
                            if (Session["wm_adm_sadmAsc"] != null)
                            {
                                isAsc = Boolean.Parse(Session["wm_adm_sadmAsc"].ToString());
                            }
                            Session["wm_adm_sadmAsc"] = !isAsc;
                        }
                        Response.Redirect(Request.RawUrl, false);
                        break;
                    case "search":
                        AdminPanelUtils.SaveState("wm_adm_sadm_condition", subValue, this.Page.Session);
                        Response.Redirect(String.Format("default.aspx?mode=subadmins"), false);
                        break;
                    case "delete":
                        // For example HFValue "3,7" deletes subadmin 3 and then 7; each piece must
                        // parse as an integer or Int32.Parse throws.
                        string[] _uids = subValue.Split(',');

                        foreach (string uid in _uids)
                        {
                            WebMail.Subadmin.Delete(Int32.Parse(uid));
                        }
                        Response.Redirect(String.Format("default.aspx?mode=subadmins"), false);
                        break;
                }
            }

            // The stored page may be the posted string or the int the list control saves when it
            // resets a search to page 1, so it is read through ToString before parsing.
            if (AdminPanelUtils.LoadState("Page", this.Page.Session) != null)
            {
                subManager.PageNumber = Int32.Parse(AdminPanelUtils.LoadState("Page", this.Page.Session).ToString());
            }
        }
	}
}
