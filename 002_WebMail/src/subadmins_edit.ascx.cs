/*
 * Form for creating or editing a subadministrator. Page_Load reads uid and mode from the query and
 * moduleID from the session, then InitSubadmin rebuilds the domain list box. In edit mode it also
 * preselects the subadmin's domains and fills the login, a masked password and the description.
 * The save button calls UpdateSubadmin or AddSubadmin based on the mode flag set earlier in the
 * same request. Both reject the main admin login or a login held by another subadmin, show errors
 * as a page message and go to the subadmin list on success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using WebMail;

public class ModulesSubadmins_subadmins_edit : System.Web.UI.UserControl
{
	#region Fields

	protected HiddenField hidUid;
	protected HtmlTable Table1;
	protected HtmlGenericControl divDomainName;
	protected Literal litDomainName;
	protected HtmlInputText textSubAdminLogin;
	protected HtmlGenericControl div1;
	protected Literal Literal1;
	protected TextBox textSubAdminPassword;
	protected HtmlGenericControl div2;
	protected Literal Literal2;
	protected HtmlInputText textDescription;
	protected ListBox selDomains;
	protected Button ButtonSave;

	protected bool _isUpdate = false;
	protected bool _isView = false;
	protected bool _isNew = false;
	protected string UID = "0";
	protected string moduleID = "";

	protected string _actionDomain = "";

	#endregion
	
	protected void Page_Load(object sender, EventArgs e)
	{
        this.Page.Form.Attributes["autocomplete"] = "off";

		if (Request.QueryString["uid"] != null)
		{
            // UID stays "0" when no uid is given.
            UID = Request.QueryString["uid"];
		}

        if (Session["moduleID"] != null)
        {
            moduleID = Session["moduleID"].ToString();
        }

		if (Request.QueryString["mode"] != null)
		{
			string action = Request.QueryString["mode"];

			// An unknown mode counts as new. With no mode at all, no flag is set, and saving still
			// goes down the add path because _isUpdate is false.
			switch (action)
			{
				case "edit":
					_isUpdate = true;
					break;
				case "view_subadmin":
					_isView = true;
					break;
				case "new":
					_isNew = true;
					break;
				default:
					_isNew = true;
					break;
			}
		}

		// This runs on every request, postbacks included, before the save click handler.
		InitSubadmin();
	}

	protected void InitSubadmin()
	{
        List<int> domains = new List<int>();
        string sGrid_uID = "";

        if (_isUpdate)
        {
            sGrid_uID = HttpUtility.UrlDecode(Request.QueryString["uid"].ToString());
            int id_subadmin=-1;
            // int.TryParse sets its out value to 0 on failure, so a non-numeric uid gives ID 0,
            // not -1.
            int.TryParse(sGrid_uID , out id_subadmin);

            // The IDs of the domains this subadmin already has decide which list items start
            // selected.
            domains = WebMail.Subadmin.GetDomainsId(id_subadmin);

        }


        WebMail.DomainCollection list = WebMail.Domain.GetDomains();
        selDomains.Items.Clear();
        // A null domain collection leaves the list box empty.
        if (list != null )
        {
            foreach (WebMail.Domain dom in list)
            {
                ListItem item = new ListItem(dom.Name,dom.ID.ToString());
                if (domains.Contains(dom.ID))
                {
                    item.Selected = true;
                }
                selDomains.Items.Add(item);
            }
        }

        

		if (_isUpdate)
		{
            int id_subadmin=-1;
            int.TryParse(sGrid_uID , out id_subadmin);
            Subadmin subadmin = Subadmin.GetSubadmin(id_subadmin);
			if (subadmin != null)
			{
				textSubAdminLogin.Value = subadmin.Login;
				// The box shows a fixed mask instead of the stored password, and UpdateSubadmin
				// reads that exact mask as "unchanged".
				textSubAdminPassword.Attributes.Add("Value", "*******");
				textDescription.Value  = subadmin.Description;
				
			}
		}
		else
		{
            _actionDomain = "Create Subadmin";
		}
	}

	protected void SaveSubadmin_OnClick(Object sender, EventArgs e)
	{
		if (_isUpdate)
		{
			UpdateSubadmin();
		}
		else
		{
			AddSubadmin();
		}
	}

	public void UpdateSubadmin()
	{
        WebMail.Settings settings = new SettingsCreator().Create();
		try
		{
            string pass = textSubAdminPassword.Text;
            int intID = -1;
            int.TryParse(UID, out intID);

            Subadmin sc = Subadmin.GetSubadmin(intID);

            if (sc != null)
            {
                // When the mask comes back unchanged, the stored password value is reused as it
                // is.
                if (pass == "*******")
                {
                    pass = sc.Password;
                }
            }
            

            // id_cur starts as the edited ID and becomes another subadmin's ID if that subadmin
            // owns the typed login. For example, editing 4 with a login owned by 9 gives 9 ≠ 4,
            // and the check below fails.
            int id_cur = intID;
            Subadmin subc = Subadmin.GetSubadmin(textSubAdminLogin.Value);
            if (subc != null)
                id_cur = subc.ID;

			// The main admin login is also refused. Unlike AddSubadmin, an empty domain selection
			// is accepted here.
			if (id_cur == intID && textSubAdminLogin.Value != settings.Common.AdminLogin)
			{
                List<string> domains = new List<string>();
                foreach (ListItem item in selDomains.Items)
                {
                    if (item.Selected)
                    {
                        domains.Add(item.Value);
                    }
                }
                // A newly typed password still equals the box text and is encrypted. A reused
                // stored password no longer equals it and is passed through unchanged.
                WebMail.Subadmin.Update(intID, textSubAdminLogin.Value, pass == textSubAdminPassword.Text ? AdminPanelUtils.EncryptPassword(pass) : pass, textDescription.Value,domains);
			}
			else
			{
				AdminPanelUtils.SetPageErrorMessage(this.Page, "Subadmin allready exists");
				return;
			}
		}
		catch(Exception EX)
		{
			WebMail.Log.WriteException(EX);
			// An inner exception's message is shown in preference to the outer one.
			AdminPanelUtils.SetPageErrorMessage(this.Page, (EX.InnerException != null ? EX.InnerException.Message : EX.Message));
			return;
		}


        AdminPanelUtils.SetPageReportMessage(this.Page, "Subadmin saved successfully.");

        // Passing false lets the response go on, so the report message above is still handled.
        Response.Redirect(string.Format("default.aspx?mode=subadmins"), false);
	}

	public void AddSubadmin()
	{
        WebMail.Settings settings = new SettingsCreator().Create();
		try
		{
            Subadmin subadm = Subadmin.GetSubadmin(textSubAdminLogin.Value);
            // The login must be unused by any subadmin and must differ from the main admin login.
            if (subadm == null && textSubAdminLogin.Value != settings.Common.AdminLogin)
            {
                List<string> domains = new List<string>();
                foreach (ListItem item in selDomains.Items)
                {
                    if (item.Selected)
                    {
                        domains.Add(item.Value);
                    }
                }
                // A new subadmin needs at least one selected domain.
                if (domains.Count > 0)
                {
                    WebMail.Subadmin.Create(textSubAdminLogin.Value, AdminPanelUtils.EncryptPassword(textSubAdminPassword.Text), textDescription.Value,domains);
                }
                else
                {
                    AdminPanelUtils.SetPageErrorMessage(this.Page, "Select at least one domain.");
                    return;
                }
            }
            else
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, "Subadmin allready exists");
                return;
            }
            

		}
		catch(Exception ex)
		{
            WebMail.Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(this.Page, (ex.InnerException != null ? ex.InnerException.Message : ex.Message));
			return;
		}

        AdminPanelUtils.SetPageReportMessage(this.Page, "Subadmin saved successfully.");

        Response.Redirect(string.Format("default.aspx?mode=subadmins"), false);
	}
}
