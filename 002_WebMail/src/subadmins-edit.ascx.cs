/*
 * Form for creating or editing one subadmin: login, password, description and the domains it may
 * manage. Page_Load takes uid and mode from the query string and sets one mode flag, then
 * InitSubadmin fills the domain list and, when editing, the stored values. SaveSubadmin_OnClick
 * sends the save to UpdateSubadmin or AddSubadmin by the edit flag, which is set again on the
 * postback because the query string is unchanged. Both reject a login equal to the panel's own
 * user or held by another subadmin, report errors through the page message, and redirect to the
 * list on success.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;

using WebMail;

public partial class PlugIns_Subadmins_subadmins_edit : UserControl
{
	#region Variables

	protected string ClientPrefix = String.Empty;
    /// <summary>
    /// Subadmin ID from the query string as text; "0" when no uid is given.
    /// </summary>
    protected string UID = "0";
    protected string pluginID = "";
    protected bool   _isUpdate;
    protected string _actionDomain = "";
    protected bool   _isView;
    protected bool   _isNew;

	#endregion
	#region event handlers

	protected void Page_Load(object sender, System.EventArgs e)
	{
		this.ClientPrefix = this.ClientID;

        if (Request.QueryString["uid"] != null)
        {
            this.UID = Request.QueryString["uid"];
        }
        if (Session["pluginID"] != null)
        {
            pluginID = Session["pluginID"].ToString();
        }
        DefaultPage _page = (this.Page as DefaultPage);
        AdminPanelSettings s = _page.Settings;
        if (Request.QueryString["mode"] != null)
        {
            // An unknown mode counts as new; with no mode value at all no flag is set, so a save
            // then creates a subadmin.
            switch (Request.QueryString["mode"])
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
        this.InitSubadmin();
    }

	#endregion

    protected void InitSubadmin()
    {
        // Outside edit mode the ID list stays empty, so nothing is preselected.
        List<int> _domainIds = new List<int>();
        string _ID = "";
        if (_isUpdate)
        {
            _ID = System.Web.HttpUtility.UrlDecode(Request.QueryString["uid"].ToString());
            _domainIds = Subadmin.GetDomainsId(Int32.Parse(_ID));
        }
        DomainCollection _domains = Domain.GetDomains();
        selDomains.Items.Clear();
        // Value 0 stands for users outside any domain; it is always the first item and is
        // preselected when the subadmin's stored domain IDs include 0.
        ListItem lItemAll = new ListItem("[Users not in domain]", "0");
        if (_domainIds.Contains(0))
        {
            lItemAll.Selected = true;
        }
        selDomains.Items.Add(lItemAll);
        if (_domains != null)
        {
            ListItem lItem;
            foreach (Domain _domain in _domains)
            {
                lItem = new ListItem(_domain.Name, _domain.ID.ToString());
                if (_domainIds.Contains(_domain.ID))
                {
                    lItem.Selected = true;
                }
                selDomains.Items.Add(lItem);
            }
        }
        if (_isUpdate)
        {
            _actionDomain = "Edit Subadmin";
            WebMail.Subadmin _subadmin = WebMail.Subadmin.GetSubadmin(Int32.Parse(_ID));
            if (_subadmin != null)
            {
                textSubAdminLogin.Value = _subadmin.Login;
                // The stored password is not shown; the mask is written as the field's value
                // attribute, and UpdateSubadmin reads an unchanged mask as keep the stored
                // password.
                textSubAdminPassword.Attributes.Add("Value", "*******");
                textDescription.Value = _subadmin.Description;
            }
        }
        else
        {
            _actionDomain = "Create Subadmin";
        }
    }

    protected void SaveSubadmin_OnClick(object sender, EventArgs e)
    {
        if (this._isUpdate)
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
        AdminPanelSettings s = (this.Page as DefaultPage).Settings;
        try
        {
            string _pass     = this.textSubAdminPassword.Text;
            // _uidUser starts as the edited ID and changes only if the typed login belongs to some
            // subadmin, so the two IDs stay equal when the login is unchanged or free; editing 5
            // with a login owned by subadmin 8 gives 8 against 5 and the error below.
            int    _uidUser = Int32.Parse(UID);
            int    _uidSearch = Int32.Parse(UID);
            Subadmin w = Subadmin.GetSubadmin(Int32.Parse(UID));
            if (w != null)
            {
                // An untouched mask is replaced by the stored password, which is already in its
                // stored form.
                if (_pass == "*******")
                {
                    _pass = w.Password;
                }
            }
            w = Subadmin.GetSubadmin(this.textSubAdminLogin.Value);
            if (w != null)
            {
                _uidUser = w.ID;
            }
            if (_uidUser == _uidSearch)
            {
                if (this.textSubAdminLogin.Value != s.User)
                {
                    List<string> _selected = new List<string>();
                    foreach (ListItem _item in selDomains.Items)
                    {
                        if (_item.Selected)
                        {
                            _selected.Add(_item.Value);
                        }
                    }
                    // _pass still equals the field text only when a new password was typed, so
                    // only then is it encrypted; a kept stored password goes through as it is.
                    WebMail.Subadmin.Update(_uidSearch, this.textSubAdminLogin.Value, _pass == this.textSubAdminPassword.Text ? AdminPanelUtils.EncryptPassword(_pass) : _pass,
                        this.textDescription.Value, _selected);
                }
                else
                {
                    AdminPanelUtils.SetPageErrorMessage(this.Page, "Subadmin allready exists");
                    return;
                }
            }
            else
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, "Subadmin allready exists");
                return;
            }
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            // The inner exception's message is shown in preference when there is one.
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            return;
        }
        AdminPanelUtils.SetPageReportMessage(this.Page, "Subadmin saved successfully.");
        Response.Redirect(String.Format("default.aspx?mode=subadmins", this.pluginID), false);
    }

    public void AddSubadmin()
    {
        AdminPanelSettings s = (this.Page as DefaultPage).Settings;
        try
        {
            // Creation goes ahead only when no subadmin has this login and it differs from the
            // panel's own user name.
            WebMail.Subadmin w = Subadmin.GetSubadmin(this.textSubAdminLogin.Value);
            if (w == null)
            {
                if (this.textSubAdminLogin.Value != s.User)
                {
                    List<string> _selected = new List<string>();
                    foreach (ListItem _item in selDomains.Items)
                    {
                        if (_item.Selected)
                        {
                            _selected.Add(_item.Value);
                        }
                    }

                    // The typed password is always encrypted here, since a new subadmin has no
                    // stored password to keep.
                    WebMail.Subadmin.Create(this.textSubAdminLogin.Value, AdminPanelUtils.EncryptPassword(this.textSubAdminPassword.Text),
                        this.textDescription.Value, _selected);
                }
                else
                {
                    AdminPanelUtils.SetPageErrorMessage(this.Page, "Subadmin allready exists");
                    return;
                }
            }
            else
            {
                AdminPanelUtils.SetPageErrorMessage(this.Page, "Subadmin allready exists");
                return;
            }
        }
        catch (Exception ex)
        {
            WebMail.Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.InnerException != null ? ex.InnerException.Message : ex.Message);
            return;
        }
        AdminPanelUtils.SetPageReportMessage(this.Page, "Subadmin saved successfully.");
        Response.Redirect(String.Format("default.aspx?mode=subadmins", this.pluginID), false);
    }
}
