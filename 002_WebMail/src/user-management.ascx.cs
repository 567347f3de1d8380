/*
 * Renders the admin list of user accounts for one chosen domain, together with an HTML domain
 * picker. Page_Load reads the sort column, sort direction and search text from session and calls
 * domainsDropDownListDataBind. That method merges domains from the WebMail database with, for
 * super admins, domains from the mail server, and settles which domain id is selected. The parsed
 * selection then steers LoadUsers, which fetches one page of accounts and writes the header and
 * rows as raw HTML into a literal. The selected domain id persists in session state between
 * requests, so the picker must be bound before the selection is parsed.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.ComponentModel;
using System.IO;
using System.Data;
using System.Collections.Generic;

using WebMail;
using XMailAdminProxy;

using AdminPanelUtils = WebMail.AdminPanelUtils;
using WBUtilsPlugin = WebMail.Plugin;

/// <summary>
///		Summary description for user_management.
/// </summary>
public class user_management : System.Web.UI.UserControl
{
	/// <summary>
	/// Id of the domain saved in session state; domainsDropDownListDataBind replaces it with the
	/// default when it is empty or not among the listed ids.
	/// </summary>
	protected string		_selectedDomain = string.Empty;
	/// <summary>
	/// Id of the first row of the sorted domain list, used as the default selection.
	/// </summary>
	protected string		domainsDropDownListSelectedValue = string.Empty;
    private SelectedValueStruct SelectedDomain;

	/// <summary>
	/// Filled by LoadUsers with the count of matching accounts; it stays 0 when no listing is made,
	/// and the page reset check compares against it.
	/// </summary>
	protected long			_accountsCount = 0;
    protected long			_userMailboxsSize = 0;

	/// <summary>
	/// Rows per page, passed to the account query and echoed to the client through HFPageSize.
	/// </summary>
	protected int			_pageSize = 20;

	protected int			page = 1;

	public int				PageNumber
	{
		get { return page; }
		set { page = value; }
	}
	/// <summary>
	/// Sort column kept in session so it survives requests; "email" when nothing was stored.
	/// </summary>
	public string			OrderBy
	{
		get 
		{
			if( Session["wm_adm_um_order"] == null )
			{
				return "email";
			}
			return Session["wm_adm_um_order"].ToString(); 
		}
		set
		{
			Session["wm_adm_um_order"] = value;
		}
	}
	/// <summary>
	/// Stored in session as the text of a bool and parsed back; a missing entry means ascending.
	/// </summary>
	public bool				Asc
	{
		get 
		{
			if( Session["wm_adm_umAsc"] == null )
			{
				return true;
			}
			return Convert.ToBoolean(Session["wm_adm_umAsc"].ToString()); 
		}
		set
		{
			Session["wm_adm_umAsc"] = value.ToString();
		}
	}
	/// <summary>
	/// Search text kept in session; empty means no filter, and a non-empty value also switches the
	/// empty-list message and enables the page reset rule.
	/// </summary>
	public string			SearchCondition
	{
		get 
		{
			if( Session["wm_adm_um_condition"] == null )
			{
				return string.Empty;
			}
			return Session["wm_adm_um_condition"].ToString(); 
		}
		set
		{
			Session["wm_adm_um_condition"] = value;
		}
	}
	/// <summary>
	/// Each holds the arrow image HTML for one header column; only the column named by OrderBy gets
	/// a value, and the others stay empty.
	/// </summary>
	protected string		si_Type		= string.Empty;
	protected string		si_Email	= string.Empty;
	protected string		si_Llogin	= string.Empty;
	protected string		si_Logins	= string.Empty;
	protected string		si_Msize	= string.Empty;

	public long UserMailboxsSize
	{
		get { return _userMailboxsSize; }
		set { _userMailboxsSize = value; }
	}

	public int PageSize
	{
		get { return _pageSize; }
		set { _pageSize = value; }
	}

	protected bool _isServerExist = false;
	protected bool _isWebMailExist = false;
	protected string ClientPrefix = string.Empty;
	/// <summary>
	/// Stays -1 when the session has no AdminID.
	/// </summary>
	protected int adminID = -1;
	/// <summary>
	/// Total user count, taken from the WebMail database or, without the WebMail plugin, from the
	/// mail server.
	/// </summary>
	protected int _totalUsers = 0;

	protected HtmlInputHidden HFAction;
	protected HtmlInputHidden HFRequest;
	protected HtmlInputHidden HFValue;
	protected HtmlInputHidden HFPageInfo;
	protected HtmlInputHidden HFPageSize;
	protected HtmlInputHidden HFMaxSize;
	protected HtmlInputHidden HFUID;

	protected LinkButton PostBackButton;
	protected LinkButton PagerButton;

	protected PlaceHolder PlaceHolderToolbar;
	
	protected PlaceHolder PlaceholderDomains;
	protected HtmlGenericControl lblDomains;
	protected Literal LiteralDomainsDropDownList;

	protected PlaceHolder Search;
	protected Literal LiteralSearchOn;

	protected Literal LiteralContactsGroups;
	protected Literal LiteralContactsViewer_1;
	protected PlaceHolder PlaceHolderUser;
	protected Literal LiteralContactsViewer_2;

	protected void Page_Load(object sender, System.EventArgs e)
	{
		ClientPrefix = this.ClientID ;
		
		// The plugins that exist decide the data sources: WebMail for database domains and
		// accounts, Server for domains read from the mail server.
		_isServerExist = WBUtilsPlugin.IsPluginExist("Server", ((DefaultPage)this.Page).Settings);
		_isWebMailExist = WBUtilsPlugin.IsPluginExist("WebMail", ((DefaultPage)this.Page).Settings);
		
		if( Request.QueryString["uid"] != null )
		{
			// The uid from the query string is URL encoded before it goes into the hidden field
			// sent back to the browser.
			HFUID.Value = HttpUtility.UrlEncode(Request.QueryString["uid"]) ;
		}

		if (Session["AdminID"] != null)
		{
			// If the stored value doesn't parse, TryParse sets adminID to 0.
			int.TryParse(Session["AdminID"].ToString(), out adminID);
		}

		LiteralSearchOn.Text = string.Empty;
		// A search of only whitespace counts as no search; the banner HTML encodes the condition
		// and links to mode=close_search to clear it.
		if( SearchCondition.Trim() != string.Empty )
		{
			string CloseSearchLink = "<a href='?mode=close_search'>reset search</a>" ;
			LiteralSearchOn.Text = string.Format( "Search result for: \"<b>{0}</b>\"<br />{1}<br /><br />",HttpUtility.HtmlEncode(SearchCondition), CloseSearchLink ) ;
		}

		user_toolbar toolbarUserControl = (user_toolbar)LoadControl("user-toolbar.ascx");
		if (toolbarUserControl != null)
		{
			PlaceHolderToolbar.Controls.Add(toolbarUserControl);
		}
		// The saved selection is read before binding because binding may overwrite _selectedDomain
		// with the default when the saved id is missing or unknown.
		_selectedDomain = ( AdminPanelUtils.LoadState("selectedDomain" , Page.Session) != null ) ? (string)AdminPanelUtils.LoadState("selectedDomain" , Page.Session) : ""  ;
		domainsDropDownListDataBind();
		// On a first visit nothing is saved yet, so the default id, the first row of the sorted
		// list, is stored for later requests.
		if( AdminPanelUtils.LoadState("selectedDomain" , Page.Session)==null || AdminPanelUtils.LoadState("selectedDomain" , Page.Session).ToString()==string.Empty )
		{
			AdminPanelUtils.SaveState("selectedDomain", domainsDropDownListSelectedValue , Page.Session);
		}
		// Parsed after binding, so a saved id that no longer appears in the picker has already
		// been replaced by the default.
		SelectedDomain = AdminPanelUtils.ParseSelectedValue(_selectedDomain);

		// For domains of type "xm" the sort is forced back to email, and the setter writes this to
		// session as well.
		if (SelectedDomain.Type == "xm")
		{
			OrderBy = "email";
		}

		// Only the column that matches OrderBy gets an arrow; an unknown OrderBy leaves every
		// header without one.
		switch( OrderBy )
		{
			case "mailing_list":
				si_Type = !Asc ? "<img src=\"images/menu/order_arrow_up.gif\">" : "<img src=\"images/menu/order_arrow_down.gif\">";
				break;
			case "email":
				si_Email = Asc ? "<img src=\"images/menu/order_arrow_down.gif\">" : "<img src=\"images/menu/order_arrow_up.gif\">";
				break;
			case "last_login":
				si_Llogin = Asc ? "<img src=\"images/menu/order_arrow_down.gif\">" : "<img src=\"images/menu/order_arrow_up.gif\">";
				break;
			case "logins_count":
				si_Logins = Asc ? "<img src=\"images/menu/order_arrow_down.gif\">" : "<img src=\"images/menu/order_arrow_up.gif\">";
				break;
			case "mailbox_size":
				si_Msize = Asc ? "<img src=\"images/menu/order_arrow_down.gif\">" : "<img src=\"images/menu/order_arrow_up.gif\">";
				break;
		}

		// The card frame around the user panel is emitted only when a user is opened by uid or a
		// new one is being created; otherwise both literals are left as they were.
		if( Request.QueryString["uid"] != null || Request.QueryString["mode"] == "new" )
		{
			LiteralContactsViewer_1.Text = @"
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
					    <td>";
			LiteralContactsViewer_2.Text = @"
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
		<div class=""wm_contacts_card_line1""></div>";
		}

		// The current page and page size go to hidden fields for paging in the browser; LoadUsers
		// may later set HFPageInfo back to 1.
		HFPageInfo.Value = page.ToString();
		HFPageSize.Value = _pageSize.ToString();

		LoadUsers(page, _pageSize, OrderBy, Asc, SearchCondition);
	}

	/// <summary>
	/// Builds the header row and one row per account as HTML and writes both into
	/// LiteralContactsGroups; any failure is reported on the page, and the list then falls back to
	/// a message row.
	/// </summary>
	private void LoadUsers(int page, int pageSize, string orderBy, bool asc, string condition)
	{
		AccountCollection accounts = null;
		string tableBody = string.Empty;
		string tableHeader = string.Empty;

		// Accounts come from the WebMail database only for "wm" domains when the WebMail plugin
		// exists, or for "xma" domains; any other type skips the query and ends in the empty-list
		// message.
		if ((SelectedDomain.Type == "wm" && _isWebMailExist) ||
			(SelectedDomain.Type == "xma"))
		{
			// Fallback header used if the domain can't be loaded; it is not empty, so the later
			// placeholder header is not applied in that case.
			tableHeader = @"
            <tr id=""contact_list_headers"" class=""wm_inbox_headers"">
	            <td colspan=""9"" width=""100%"">
	            </td>
            </tr>";

			// The settings path is set before the DbManager is created from the data folder.
			Utils.SettingsPath = AdminPanelUtils.GetWebMailFolder();
			DbManager dbm = new DbManagerCreator().CreateDbManager(AdminPanelUtils.GetWebMailDataFolder());
			try
			{
				dbm.Connect();
				// The result is kept in _userMailboxsSize, which UserMailboxsSize exposes.
				_userMailboxsSize = User.GetUserMailboxsSize( -1 );

				Domain domain = new Domain();
				// The name "all" maps to domain ID 0, the same ID whose presence in a subadmin's
				// list adds the "[Users not in domain]" entry.
				if (SelectedDomain.Name != "all")
				{
					domain = Domain.LoadFromDb(SelectedDomain.Name);
				}
				else
				{
					domain.ID = 0;
				}
				// If no domain is loaded by that name, no accounts are queried, and the fallback
				// header with an empty body remains.
				if (domain != null)
				{
					// The count and the page query take the same condition and domain ID, so the
					// count covers the same set that paging runs over.
					_accountsCount = dbm.GetAccountsCountNotDel(condition, domain.ID);
					// With a search active, a page beyond the result count jumps back to page 1
					// before the page is read. The reset is saved as "UsersPage" and sent to the client.
					if (page > (_accountsCount + _pageSize - 1) / _pageSize && SearchCondition.Trim() != string.Empty)
					{
						page = 1;
						AdminPanelUtils.SaveState("UsersPage", page, Page.Session);
						HFPageInfo.Value = page.ToString();
					}
					accounts = dbm.SelectAccountsAdminReader(page, pageSize, orderBy, asc, condition, domain.ID);
					tableHeader = string.Format(@"
		            <tr id=""contact_list_headers"" class=""wm_inbox_headers"">
			            <td style=""overflow: hidden; text-align: center; padding-top: 0pt; padding-left: 2px; padding-right: 2px;"" width=""19"">
		                    <input type=""checkbox"" id=""allcheck"" onclick=""Selection.CheckAllBox(this);"" />	
			            </td>
			            <td class=""wm_inbox_headers_separate_noresize"" width=""1""></td>
                        <td id=""mailing_list"" class=""wm_inbox_headers_from_subject wm_control"" width=""40"" onclick=""javascript:Sort(this);"">
                            Type{0}
                        </td>
		                <td class=""wm_inbox_headers_separate_noresize"" width=""1""></td>
                        <td id=""email"" class=""wm_inbox_headers_from_subject wm_control"" width=""158"" onclick=""javascript:Sort(this);"">
                            Email{1}
			            </td>
			            <td class=""wm_inbox_headers_separate_noresize"" width=""1""></td>
                        <td id=""last_login"" class=""wm_inbox_headers_from_subject wm_control"" width=""115"" onclick=""javascript:Sort(this);"">
                            Last Login{2}
		                </td>
			            <td class=""wm_inbox_headers_separate_noresize"" width=""1""></td>
			            <td id=""mailbox_size"" class=""wm_inbox_headers_from_subject wm_control"" onclick=""javascript:Sort(this);"">
                            Mailbox Size{3}
		                </td>
		            </tr>  
                    ", si_Type, si_Email, si_Llogin, si_Msize);

					string mailboxSize = string.Empty;
					string accountIcon;
					string lastLogin;

					foreach (WebMail.Account account in accounts)
					{
						// The size is divided by 1024 and rounded, so 1536000 becomes "1500KB".
						mailboxSize = string.Format("{0}KB", Math.Round(account.MailboxSize / 1024.0));

						// The icon name is "M" for mailing lists and "U" otherwise, with
						// "_disable" appended for deleted accounts, e.g. "M_disable".
						accountIcon = account.MailingList ? "M" : "U";
						if (account.Deleted)
						{
							accountIcon += "_disable";
						}

						lastLogin = string.Empty;
						// Read separately so that a failure for one account is logged and its row
						// still shows, with an empty last login.
						try
						{
							lastLogin = account.UserOfAccount.Settings.LastLogin.ToString();
						}
						catch (Exception e)
						{
							Log.WriteException(e);
						}

						// The row id is the domain type and account id joined by an underscore,
						// e.g. "wm_15"; only the email is HTML encoded here.
						tableBody += string.Format(@"
				        <tr class=""wm_inbox_read_item"" id=""{0}_{1}"">
					        <td style=""overflow: hidden; text-align: center; padding-top: 0pt; padding-left: 2px; padding-right: 2px;"" id=""none"">
						        <input type=""checkbox"" />
					        </td>
                            <td />
                            <td style=""padding-left: 2px; padding-right: 2px;"" id=""none"">
				                <img src=""images/icons/{2}.gif"" />
			                </td>
                            <td />
                            <td class=""wm_inbox_from_subject"" style=""padding-left: 2px; padding-right: 2px;"">
						        <nobr>{3}</nobr>
					        </td>
                            <td />
					        <td class=""wm_inbox_from_subject"" style=""padding-left: 2px; padding-right: 2px;"">
						        <nobr>{4}</nobr>
					        </td>
                            <td />
					        <td class=""wm_inbox_from_subject"" style=""padding-left: 2px; padding-right: 2px;"">
                                {5}
                            </td>
				        </tr>",
							SelectedDomain.Type, account.ID, accountIcon, HttpUtility.HtmlEncode(account.Email), lastLogin, mailboxSize);

					}
				}
			}
			catch(Exception e)
			{
				// The inner exception's message is shown in preference to the outer one when it
				// exists.
				AdminPanelUtils.SetPageErrorMessage(Page, (e.InnerException != null) ? e.InnerException.Message : e.Message);
				Log.WriteException(e);
			}
			finally
			{
				// Runs whether or not Connect or the queries threw.
				dbm.Disconnect();
			}
		}

	    // With nothing listed, the message row depends on whether a search is active.
	    if (tableBody == string.Empty)
	    {
            if (SearchCondition.Trim() != string.Empty)
            {
                tableBody = @"
                <tr id=""none"">
                    <td colspan=""10"">
                        <div class=""wm_inbox_info_message"">The result is empty</div>
                    </td>
                </tr>";
            }
            else
            {
                tableBody = @"
                <tr id=""none"">
                    <td colspan=""10"">
                        <div class=""wm_inbox_info_message"">No users in this domain</div>
                    </td>
                </tr>";
            }
	    }

		// Only reached when no listing branch ran, so the table still gets a one-cell header row.
		if (tableHeader.Trim() == string.Empty)
		{
			tableHeader = @"
		            <tr id=""contact_list_headers"" class=""wm_inbox_headers"">
			            <td style=""overflow: hidden; text-align: center; padding-top: 0pt; padding-left: 2px; padding-right: 2px;"">
			            </td>
                    </tr>";
		}
		LiteralContactsGroups.Text =  tableHeader + tableBody;
	}

	#region Web Form Designer generated code
	
	protected override void OnInit(EventArgs e)
	{
		//
		// CODEGEN: This call is required by the ASP.NET Web Form Designer.
		//
		InitializeComponent();
		base.OnInit(e);
	}
		
	/// <summary>
	///		Required method for Designer support - do not modify
	///		the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{

	}
	#endregion
    
	/// <summary>
	/// Builds the domain picker as HTML links, each calling DoSelectDomain with its id. Rows gather
	/// in a table of id, display name and type: "wm_" ids for database domains, "xma_" ids for
	/// those using the WMServer protocol, and "xm_" ids for domains that only the mail server
	/// lists. It also settles _selectedDomain and domainsDropDownListSelectedValue.
	/// </summary>
	public void domainsDropDownListDataBind()
	{
		string DomainsDropDownList = string.Empty;
		string selectLink = string.Empty;
		string selectedCaption = string.Empty;
        string selectedType = string.Empty;
        string domainsMenu = string.Empty;

        DataTable dt = new DataTable();
        dt.Columns.Add("id", typeof(string));
        dt.Columns.Add("name", typeof(string));
        dt.Columns.Add("type", typeof(string));

        // Database domains are read only with the WebMail plugin; errors are shown on the page,
        // and the rows gathered so far are kept.
        if (_isWebMailExist)
        {
            try
            {
                DomainCollection domains = null;
                if (_isServerExist)
                {
                    // Super admins always get the "[Users not in domain]" entry; subadmins get it
                    // only when their domain ids include 0.
                    if (AdminPanelUtils.IsSuperAdmin(Page.Session, ((DefaultPage)this.Page).Settings))
                    {
                        dt.Rows.Add(new object[] { "wm_all", "[Users not in domain]", "domWebMail" });
                        domains = Domain.GetDomains();
                    }
                    else
                    {
                        // AdminID is read from saved state and parsed with int.Parse, so a missing
                        // or non-numeric value throws and lands in the catch below.
                        domains = Subadmin.GetDomains(int.Parse(AdminPanelUtils.LoadState("AdminID", Page.Session).ToString()));
                        List<int> domainIDs = Subadmin.GetDomainsId(int.Parse(AdminPanelUtils.LoadState("AdminID", Page.Session).ToString()));
                        if (domainIDs.Contains(0))
                        {
                            dt.Rows.Add(new object[] { "wm_all", "[Users not in domain]", "domWebMail" });
                        }
                    }
                }
                else
                {
                    if (AdminPanelUtils.IsSuperAdmin(Page.Session, ((DefaultPage)this.Page).Settings))
                    {
                        dt.Rows.Add(new object[] { "wm_all", "[Users not in domain]", "domWebMail" });
                        domains = Domain.GetDomains(new short[] { 0, 1 });
                    }
                    else
                    {
                        domains = Subadmin.GetDomains(int.Parse(AdminPanelUtils.LoadState("AdminID", Page.Session).ToString()));
                        List<int> domainIDs = Subadmin.GetDomainsId(int.Parse(AdminPanelUtils.LoadState("AdminID", Page.Session).ToString()));
                        if (domainIDs.Contains(0))
                        {
                            dt.Rows.Add(new object[] { "wm_all", "[Users not in domain]", "domWebMail" });
                        }
                    }
                }

                _totalUsers = User.GetAllUsersCount();

                foreach (Domain domain in domains)
                {
                    string domId = string.Empty;
                    string domType = string.Empty;
                    string domName = domain.Name;
                    // Domains using the WMServer incoming protocol are marked as mail-server
                    // domains with an "xma_" id; all others get "wm_".
                    if (domain.MailIncomingProtocol == IncomingMailProtocol.WMServer)
                    {
                        domId = "xma_" + domName;
                        domType = "domXMail";
                    }
                    else
                    {
                        domId = "wm_" + domName;
                        domType = "domWebMail";
                    }
                    dt.Rows.Add(new object[] { domId, domName, domType });
                }
            }
            catch (Exception e)
            {
                AdminPanelUtils.SetPageErrorMessage(Page, (e.InnerException != null) ? e.InnerException.Message : e.Message);
                Log.WriteException(e);
            }
        }
		
		// Mail-server domains are added only for a super admin when the Server plugin exists.
		if (_isServerExist && AdminPanelUtils.IsSuperAdmin(Page.Session, ((DefaultPage)this.Page).Settings))
		{
			try
			{
                XMLayer Ly = XMServer.CreateXMLayer();
				Ly.Login();
                string result = Ly.ListDomains();
                if (!_isWebMailExist)
                {
                    // The server total is used only when no WebMail database count was taken.
                    _totalUsers = Ly.GetTotalUsers("*");
                }
                using (StringReader sr = new StringReader(result))
				{
					string response = string.Empty;
					// The listing is read line by line and stops at a line holding just "."; each
					// name has its surrounding double quotes removed.
					while ((response = sr.ReadLine()) != null)
					{
						response = response.Trim();
						if (response == ".")
						{
							break;
						}
						string domName = response.Trim('"');
						string domId = "xm_" + response.Trim('"');
						// Single quotes are doubled so the name stays a valid DataTable filter
						// literal, e.g. O'Brien.com becomes 'O''Brien.com'; a name already listed
						// from the database is not added again.
						DataRow[] selectedRow = dt.Select("name = '" + domName.Replace("'", "''") + "'");
						if (selectedRow.Length == 0)
						{
							dt.Rows.Add(new object[] { domId, domName, "domXMail" });
						}
					}
				}
				Ly.Logout();
			}
			catch (Exception e)
			{
				Log.WriteException(e);
				AdminPanelUtils.SetPageErrorMessage(Page, (e.InnerException != null) ? e.InnerException.Message : e.Message);
			}
		}

        // Sorting by type and then name puts "domWebMail" entries before "domXMail" ones, and the
        // first row after sorting becomes the default selection.
        dt.DefaultView.Sort = "type, name";
        dt = dt.DefaultView.ToTable();
        foreach (DataRow dr in dt.Rows)
        {
            // определяем значение по умолчанию
            if (String.IsNullOrEmpty(domainsDropDownListSelectedValue.Trim()))
            {
                domainsDropDownListSelectedValue = dr["id"].ToString();
            }
            // A saved id that is empty or not in the list is replaced by the default; since the
            // default comes from the first row, this check settles on the first iteration.
            if (String.IsNullOrEmpty(_selectedDomain.Trim())
                || dt.Select("id = '" + _selectedDomain.Replace("'", "''") + "'").Length == 0)
            {
                _selectedDomain = domainsDropDownListSelectedValue;
            }
            // The selected row also supplies the caption link shown while the menu is closed, with
            // the domain type as a CSS class.
            if (dr["id"].ToString() == _selectedDomain)
            {
                selectLink = string.Format("javascript:DoSelectDomain('{0}');", dr["id"]);
                selectedCaption = string.Format(@"
                <a class=""l1"" href=""javascript:void(0);"" title=""{0}"">
                    <div class=""link {1}""><div>{0}</div></div>
                    <!--[if gte IE 7]><!--></a><!--<![endif]-->", dr["name"], dr["type"]);
                selectedType = "SelectedDomain";
            }
            else
            {
                selectedType = string.Empty;
                selectLink = string.Format("javascript:DoSelectDomain('{0}');", dr["id"]);
            }
            // список всех доменов
            DomainsDropDownList += string.Format(@"
            <a class=""l2"" title=""{0}"" href=""{4}"">
                <div class=""{3} {2}"">{0}</div>
            </a>", dr["name"], dr["id"], selectedType, dr["type"], selectLink);
        }

        // With no rows there is no caption, so the label is hidden and the literal is set to
        // empty.
        if (selectedCaption.Trim() != "" && DomainsDropDownList != "")
        {
            domainsMenu = string.Format(@"
            <div class=""menu_select"">
             {0}
              <div class=""dd"">
                  <table border=""0"" cellpadding=""0"" cellspacing=""0"">
                      <tr>
                        <td>{1}</td>
                      </tr>
                  </table>
              </div>
              <!--[if lte IE 6]></a><![endif]-->
            </div> 
            ", selectedCaption, DomainsDropDownList);
        }
        else
        {
            lblDomains.Visible = false;
        }
        LiteralDomainsDropDownList.Text = domainsMenu;

	}
}
