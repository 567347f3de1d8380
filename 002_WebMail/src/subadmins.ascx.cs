/*
 * Renders the paged, sortable and searchable list of subadmins. Sort column, direction and search
 * text are kept in the session under keys that main.ascx.cs also writes, so they survive its
 * redirects; the page number comes in through PageNumber. Page_Load builds the search banner and
 * sort-arrow markup, adds the toolbar, adds the card frame when a subadmin is opened or created,
 * writes page and page size to hidden fields and then calls LoadSubadmins. That method counts the
 * matches, resets the page during a search when it is past the end, fetches one page and writes it
 * as table rows.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.Security;
using System.Data;

using WebMail;

public partial class subadmins_management : UserControl
{
	#region Variables

    protected OutputDomains _outputDomains;
    protected int _pageSize = 20;
    protected int _subadminsCount;
    protected bool showXMailDomains = true;
    protected int page = 1;
    protected string pluginID = "";
    protected int _isCustom;
    protected bool _isServerExist;
    protected bool _isWebMailExist;

    public int PageNumber
    {
        get { return page; }
        set { page = value; }
    }

    /// <summary>
    /// Sort column kept in the session; login when none is stored.
    /// </summary>
    public string OrderBy
    {
        get
        {
            string retVal = "login";
            if (Session["wm_adm_sadm_order"] != null)
            {
                retVal = Session["wm_adm_sadm_order"].ToString();
            }
            return retVal;
        }
        set
        {
            Session["wm_adm_sadm_order"] = value;
        }
    }
   
    /// <summary>
    /// Direction is stored as the text True or False; main.ascx.cs may store a bool under the same
    /// key, which ToString turns into the same text. With nothing stored the list is ascending.
    /// </summary>
    public bool Asc
    {
        get
        {
            if (Session["wm_adm_sadmAsc"] == null)
            {
                return true;
            }
            
            return Convert.ToBoolean(Session["wm_adm_sadmAsc"].ToString());
        }
        set
        {
            Session["wm_adm_sadmAsc"] = value.ToString();
        }
    }

    /// <summary>
    /// Empty text means no search; a non-blank value shows the search banner and filters both the
    /// count and the page fetch.
    /// </summary>
    public string SearchCondition
    {
        get
        {
            if (Session["wm_adm_sadm_condition"] != null)
            {
                return Session["wm_adm_sadm_condition"].ToString();
            }
            return String.Empty;
        }
        set { Session["wm_adm_sadm_condition"] = value; }
    }

    public int PageSize
    {
        get { return _pageSize; }
        set { _pageSize = value; }
    }

    /// <summary>
    /// Arrow image markup for the column headers; only the sorted column gets one.
    /// </summary>
    protected string si_Login = String.Empty;
    protected string si_Description = String.Empty;

	#endregion

    protected string ClientPrefix = String.Empty;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFAction;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFRequest;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFValue;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFPageInfo;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFPageSize;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFMaxSize;
    protected System.Web.UI.HtmlControls.HtmlInputHidden HFUID;

	#region event handlers

	protected void Page_Load(object sender, System.EventArgs e)
	{
        if (Session["pluginID"] != null)
        {
            pluginID = Session["pluginID"].ToString();
        }
		this.ClientPrefix = this.ClientID;
        if (Request.QueryString["uid"] != null)
        {
            this.HFUID.Value = System.Web.HttpUtility.UrlEncode(Request.QueryString["uid"]);
        }
		this.LiteralSearchOn.Text = string.Empty;
        if (this.SearchCondition.Trim() != string.Empty)
        {
			// The reset link leads to mode=close_search, which main.ascx.cs handles by clearing
			// the search and reloading the list.
			string reset_search = "<a href='?mode=close_search'>reset search</a>";
			this.LiteralSearchOn.Text = String.Format("Search result for: \"<b>{0}</b>\"<br />{1}<br /><br />", System.Web.HttpUtility.HtmlEncode(this.SearchCondition), reset_search);
		}

        // Only login and description get an arrow, down for ascending and up for descending; any
        // other stored column shows none.
        switch (OrderBy)
        {
            case "login":
                if (Asc)
                {
                    si_Login = "<img src=\"images/menu/order_arrow_down.gif\">";
                }
                else
                {
                    si_Login = "<img src=\"images/menu/order_arrow_up.gif\">";
                }
                break;
            case "description":
                if (Asc)
                {
                    si_Description = "<img src=\"images/menu/order_arrow_down.gif\">";
                }
                else
                {
                    si_Description = "<img src=\"images/menu/order_arrow_up.gif\">";
                }
                break;
        }

        PlugIns_Subadmins_subadmins_toolbar toolbar_control = LoadControl("subadmins-toolbar.ascx") as PlugIns_Subadmins_subadmins_toolbar;

        if (toolbar_control != null)
        {
            this.PlaceHolderToolbar.Controls.Add(toolbar_control);
        }
        // LiteralContactsViewer_1 opens the card's bordered table and cell and
        // LiteralContactsViewer_2 closes them; both are set only when a uid is given or mode is
        // new.
        if (Request.QueryString["uid"] != null || Request.QueryString["mode"] == "new")
        {
            this.LiteralContactsViewer_1.Text = @"
		    <div class=""wm_contacts_card_line1""></div>
		    <div class=""wm_contacts_card_line2""></div>
		    <div class=""wm_contacts_card_line3""></div>
		    <div class=""wm_contacts_card_line4""></div>
		    <div class=""wm_contacts_card_line5""></div>
		        <div>
			        <table class=""wm_contacts_card_content"" id=""wm_contacts_card"">
				        <tr>
					        <td class=""wm_contacts_card_top_left"">
						        <div class=""wm_contacts_card_corner""></div>
					        </td>
					        <td class=""wm_contacts_card_top""></td>
					        <td class=""wm_contacts_card_top_right"">
						        <div class=""wm_contacts_card_corner""></div>
					        </td>
				        </tr>
				        <tr>
					        <td class=""wm_contacts_card_left""></td>
					        <td>
			        ";

            this.LiteralContactsViewer_2.Text = @"
					        </td>
					        <td class=""wm_contacts_card_right""></td>
				        </tr>
				        <tr>
					        <td class=""wm_contacts_card_bottom_left"">
						        <div class=""wm_contacts_card_corner""></div>
					        </td>
					        <td class=""wm_contacts_card_bottom""></td>
					        <td class=""wm_contacts_card_bottom_right"">
						        <div class=""wm_contacts_card_corner""></div>
					        </td>
				        </tr>
			        </table>
		        </div>
		    <div class=""wm_contacts_card_line5""></div>
		    <div class=""wm_contacts_card_line4""></div>
		    <div class=""wm_contacts_card_line3""></div>
		    <div class=""wm_contacts_card_line2""></div>
		    <div class=""wm_contacts_card_line1""></div>
			        ";
        }

        // A postback carries this shown page number back in HFPageInfo, which main.ascx.cs saves
        // to the session.
        this.HFPageInfo.Value = page.ToString(); ;
		this.HFPageSize.Value = this._pageSize.ToString();
        LoadSubadmins(this.page, this._pageSize, this.OrderBy, this.Asc, this.SearchCondition);		
	}

	#endregion

	#region public methods
	
    /// <summary>
    /// Errors in counting or fetching are logged and shown and leave the list empty rather than
    /// stopping the page.
    /// </summary>
    public void LoadSubadmins(int page, int pageSize, string orderBy, bool asc, string condition)
    {
        SubadminCollection _subadmins = null;
        string rowsHtml = String.Empty;
        try
        {
            // The count uses the session search text and the fetch below uses the condition
            // argument; Page_Load passes the same value for both.
            _subadminsCount = WebMail.Subadmin.Count(this.SearchCondition.Trim());
            // (count + size - 1) / size is the page count rounded up: 41 matches at 20 per page
            // give 60 / 20 = 3 pages, so page 4 goes back to 1, and 0 matches give 0 pages, so any
            // page resets. This happens only while a search is active, and only the local page
            // changes, not the page field.
            if (page > (_subadminsCount + _pageSize - 1) / _pageSize && this.SearchCondition.Trim() != "")
            {
                page = 1;
                // Saved to the session and the hidden field so the next request stays on page 1.
                AdminPanelUtils.SaveState("Page", page, this.Page.Session);
                this.HFPageInfo.Value = page.ToString();
            }
            _subadmins = WebMail.Subadmin.GetSubadmins(page, pageSize, orderBy, asc, condition);
        }
        catch (Exception e)
        {
            AdminPanelUtils.SetPageErrorMessage(this.Page, e.Message);
            Log.WriteException(e);
        }
        try
        {
			this.HFMaxSize.Value = _subadminsCount.ToString();

            if (_subadmins != null)
            {
                foreach (Subadmin subadmin in _subadmins)
                {
                        // Each row has five cells; the row id holds the subadmin ID, and login and
                        // description are HTML-encoded.
                        rowsHtml += @"
				    <tr class=""wm_inbox_read_item"" id=""" + System.Web.HttpUtility.UrlEncode(subadmin.ID.ToString()) + @""">
					    <td style=""padding-left: 2px; padding-right: 2px;"" id=""none"">
						    <input type=""checkbox"" />
					    </td>
                        <td />
					    <td class=""wm_inbox_from_subject"" style=""padding-left: 2px; padding-right: 2px;"">
						    " + System.Web.HttpUtility.HtmlEncode(subadmin.Login) + @"
					    </td>
                        <td />
					    <td class=""wm_inbox_from_subject"" style=""padding-left: 2px; padding-right: 2px;"">
						    " + System.Web.HttpUtility.HtmlEncode(subadmin.Description) + @"
					    </td>
				    </tr>
				    ";
                }
            }
            // No rows, whether from an empty result or a failed fetch, gives one message row
            // spanning the five columns.
            if (rowsHtml == String.Empty)
            {
                rowsHtml = @"
                <tr>
                    <td colspan=""5"">
                        <div class=""wm_inbox_info_message"">The result is empty</div>
                    </td>
                </tr>";
            }

            this.LiteralContactsGroups.Text = rowsHtml;
        }
        catch (Exception ex)
        {
            Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
        }
    }
    #endregion
}
