/*
 * Admin panel plugin for managing users. It first decides whether it may load at all, then checks
 * that the WebMail database is configured. After that it loads the users list control and,
 * depending on the "mode" query value, nests a create or edit form inside it, or runs a delete.
 * Postbacks read the list control's hidden fields (page, action, value) and apply search, sort,
 * domain selection, bulk delete or enable/disable, saving results in the session and redirecting
 * back to the list. Deletion goes through DeleteUser, which chooses mail server removal, WebMail
 * account removal or both from the type part of each selected value. Session keys such as
 * "selectedDomain" and "UsersPage" are also read by the user controls.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

using WebMail;
using System.Data.SqlClient;
using System.Web;

public class PlugIns_Users_main : AdminPanelMainPlugin
{
	#region constructor
	protected PlugIns_Users_main() : base()
	{
		SetPluginID("Users");
	}
	#endregion

	/// <summary>
	/// The plugin loads whenever a "WebMailLite" plugin is present under the current folder;
	/// otherwise loading depends on the license key in the page settings passing validation.
	/// </summary>
	public override bool CanLoadPlugin()
	{
		bool bLoad = false;
		if(Plugin.IsPluginExist(MapPath("."), "WebMailLite"))
		{
			bLoad = true;
		}
		else
		{
			bLoad = AdminPanelUtils.ValidationLicenseKey(((DefaultPage)Page).Settings.LicenseKey);
		}
		return bLoad;
	}
	protected System.Web.UI.WebControls.PlaceHolder ContentPlaceHolder;

	protected void Page_Load(object sender, System.EventArgs e)
	{
		((DefaultPage)Page).Body = " onresize=\"ResizeElements('all');\"";
		AdminPanelUtils.ShowReportAndReportMessages(Page);

		//	check database settings
		bool bIsSettings = true;
		// get database settings only if webmail plugin exists
		if(Plugin.IsPluginExist("WebMail", ((DefaultPage)Page).Settings))
		{
			WebMailSettingsCreator settingsCreator = new WebMailSettingsCreator();
			WebmailSettings settings = settingsCreator.CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
			// Without a custom connection string, SQL Server and MySQL count as unconfigured only
			// when both DSN and login are blank, and Access needs a database file path; any other
			// database type passes.
			if(!settings.UseCustomConnectionString)
			{
				switch (settings.DbType)
				{
					case SupportedDatabase.MsSqlServer:
					case SupportedDatabase.MySql:
						if(string.IsNullOrEmpty(settings.DbDsn.Trim()) && string.IsNullOrEmpty(settings.DbLogin.Trim()) )
						{
							bIsSettings = false;
						}
						break;
					case SupportedDatabase.MsAccess:
						if(string.IsNullOrEmpty(settings.DbPathToMdb.Trim()))
						{
							bIsSettings = false;
						}
						break;
				}
			}
			else
			{
				if (string.IsNullOrEmpty(settings.DbCustomConnectionString.Trim()))
				{
					bIsSettings = false;
				}
			}
		}
		
		// When the database is not configured, none of the controls are loaded and only the error
		// message at the end is shown.
		if(bIsSettings)
		{
			// default page mode
			string mode = Request.QueryString["mode"];
			string domainList = Request.QueryString["filter"];
			string mailingList = Request.QueryString["mlist"];

				// The list control is loaded before the mode branches because the create and edit
				// forms are added into its "PlaceHolderUser" child, and postback handling reads
				// its hidden fields.
				user_management uManagement = (user_management)LoadControl("users.ascx");
				if(uManagement != null)
				{
					//sort settings
					string strAsc = Request.QueryString["asc"];
					// "asc" is compared case-insensitively with "true", so any other non-empty
					// value such as "no" sets Asc to false; a missing value keeps the control's
					// default.
					if (!String.IsNullOrEmpty(strAsc)) 						
						uManagement.Asc = 0 == String.Compare(strAsc, "true", true, System.Globalization.CultureInfo.InvariantCulture);
					string strOrderBy = Request.QueryString["order"];
					if (!String.IsNullOrEmpty(strOrderBy)) 				
						uManagement.OrderBy = strOrderBy;
					uManagement.ID = "userMngtID";
					ContentPlaceHolder.Controls.Add(uManagement);
				}

			try
			{
				// The default "users" matches none of the branches below, so only the list is
				// shown.
				if(String.IsNullOrEmpty(mode))
				{
					mode = "users";
				}

				if(String.Compare(mode, "new", true, System.Globalization.CultureInfo.InvariantCulture) == 0)						// user create mode
				{
					// The form depends on the type of the domain saved under "selectedDomain":
					// "xm" and "xma" get the mail server create form, "wm" gets the WebMail edit
					// form with no account ID set, and other types add no form.
					SelectedValueStruct selVal = AdminPanelUtils.ParseSelectedValue(AdminPanelUtils.LoadState("selectedDomain", Page.Session).ToString());
					if (selVal.Type == "xm" || selVal.Type == "xma")
					{
						user_create ucreate = (user_create)LoadControl("user-create.ascx");
						if (mailingList != null && mailingList == "1") 
							ucreate.MailingList = true;
						if (ucreate != null) uManagement.FindControl("PlaceHolderUser").Controls.Add(ucreate);
					}
					if (selVal.Type == "wm")
					{
						user_webmail_edit uwedit = (user_webmail_edit)LoadControl("user-wm-edit.ascx");
						if (uwedit != null)
						{
							uwedit.ID = "userDetailsID";
							uManagement.FindControl("PlaceHolderUser").Controls.Add(uwedit);
						}
					}
				}
				else if(String.Compare(mode, "edit", true, System.Globalization.CultureInfo.InvariantCulture) == 0)				// user edit mode
				{
					string uid = Request.QueryString["uid"];
					if(uid.Length > 0)
					{
						try
						{
							// For "wm" the name part must parse as an integer account ID; for "xm"
							// and "xma" the name and type are passed on as strings. A parse
							// failure is caught below, logged, and shown as a page error, with the
							// inner exception's message preferred.
							SelectedValueStruct selValue = AdminPanelUtils.ParseSelectedValue(uid);
							switch (selValue.Type)
							{
								case "wm":
									user_webmail_edit wmail_control = (user_webmail_edit)LoadControl("user-wm-edit.ascx");
									if (wmail_control != null)
									{
										wmail_control.AccountID = int.Parse(selValue.Name);
										wmail_control.Update = true;
										wmail_control.ID = "userDetailsID";
										uManagement.FindControl("PlaceHolderUser").Controls.Add(wmail_control);
									}
									break;
								case "xm":
								case "xma":
									user_xwebmail_edit xmail_control = (user_xwebmail_edit)LoadControl("user-xm-edit.ascx");
									if (xmail_control != null)
									{
										xmail_control.AccountID = selValue.Name;
										xmail_control.AccountType = selValue.Type;
										xmail_control.ID = "userDetailsID";
										uManagement.FindControl("PlaceHolderUser").Controls.Add(xmail_control);
									}
									break;
							}
						}
						catch(Exception exc)
						{
							Log.WriteException(exc);
							AdminPanelUtils.SetPageErrorMessage(Page, exc.InnerException != null ? exc.InnerException.Message : exc.Message);
						}
					}
				}
				else if(String.Compare(mode, "delete", true, System.Globalization.CultureInfo.InvariantCulture) == 0)				// user delete mode
				{
					string uid = Request.QueryString["uid"];
					if(uid.Length > 0)
					{
						// In this mode uid is passed as it is and must be a bare numeric WebMail
						// account ID, not a type-prefixed value as in edit mode.
						DeleteWebMailUser(uid);
					}
					Response.Redirect("default.aspx?mode=users", true);
				}
				else if (String.Compare(mode, "close_search", true, System.Globalization.CultureInfo.InvariantCulture) == 0)
				{
					// Closing the search clears the saved condition, so the list is shown
					// unfiltered again.
					AdminPanelUtils.SaveState("wm_adm_um_condition", "", Page.Session);
					Response.Redirect("default.aspx?mode=users", true);
				}

				// A "filter" query value becomes the selected domain for this and later requests.
				if (!String.IsNullOrEmpty(domainList))
				{
					AdminPanelUtils.SaveState("selectedDomain", domainList, Page.Session);
				}

				if(Page.IsPostBack)
				{
					string sAction = "";
					string sValue = "";
					// If HFPageInfo was not posted, sAction stays empty and the switch below does
					// nothing. If it was posted, its value is saved as the current page.
					if (Request[uManagement.FindControl("HFPageInfo").UniqueID] != null)
					{
						AdminPanelUtils.SaveState("UsersPage", Request[uManagement.FindControl("HFPageInfo").UniqueID].ToString(), Page.Session);
						sAction = Request[uManagement.FindControl("HFAction").UniqueID].ToString();
						sValue = Request[uManagement.FindControl("HFValue").UniqueID].ToString();
					}

					switch(sAction)
					{
						case "search":
							AdminPanelUtils.SaveState("wm_adm_um_condition", sValue, Page.Session);
							Response.Redirect("default.aspx?mode=users", false);
							break;

						// Each sort postback saves the order column and flips the stored ascending
						// flag. A missing flag counts as true, so the first sort stores false.
						case "sort":					
							if (sValue == "")
								break;
							AdminPanelUtils.SaveState("wm_adm_um_order", sValue, Page.Session);
							bool bAsc = true;
							if (Session["wm_adm_umAsc"] != null)
								bAsc = Boolean.Parse(Session["wm_adm_umAsc"].ToString());
							Session["wm_adm_umAsc"] = !bAsc;
							Response.Redirect(Request.RawUrl, false);
							break;

                        // Choosing a domain resets paging to page 1.
                        case "select":                     
                            if (sValue == "")
                                break;
                            AdminPanelUtils.SaveState("selectedDomain", sValue, Page.Session);
                            AdminPanelUtils.SaveState("UsersPage", "1", Page.Session);
                            Response.Redirect("default.aspx?mode=users", false);
                            break;                                              
                            
						case "delete":
							try
							{
								// sValue is a comma-separated list of type-prefixed account
								// values, each deleted against the name of the currently selected
								// domain (empty when none is saved). The first exception stops the
								// remaining deletions. Results go through the session because the
								// page redirects afterwards.
								string[] accountsForDelete = sValue.Split(',');
								foreach (string account in accountsForDelete)
								{
									string selectedDomain = AdminPanelUtils.LoadState("selectedDomain", Page.Session) != null ?
										(string)AdminPanelUtils.LoadState("selectedDomain", Page.Session) : "";
									SelectedValueStruct selValUser = AdminPanelUtils.ParseSelectedValue(account);
									SelectedValueStruct selValDomain = AdminPanelUtils.ParseSelectedValue(selectedDomain);
									DeleteUser(selValUser.Name, selValUser.Type, selValDomain.Name);
								}
								AdminPanelUtils.SaveState("SessPageReportMessage", "Update successful!", Page.Session);
							}
							catch
							{
								AdminPanelUtils.SaveState("SessPageErrorMessage", "Update unsuccessful!", Page.Session);
							}
							Response.Redirect("default.aspx?mode=users", false);
							break;

						case "enable":
						case "disable":
							// Every listed value must carry a numeric name, because it is loaded
							// as a WebMail account ID. Enable clears the Deleted flag and disable
							// sets it.
							string[] accounts = sValue.Split(',');
							foreach (string id_acct in accounts)
							{
								SelectedValueStruct selValUser = AdminPanelUtils.ParseSelectedValue(id_acct);
								Account acc = Account.LoadFromDb(Int32.Parse(selValUser.Name), -1);
								if (sAction == "enable")
									acc.Deleted = false;
								else
									acc.Deleted = true;
								acc.Update(false);
							}

							Response.Redirect("default.aspx?mode=users", false);
							break;
					}
				}
			}
			catch( Exception exc )
			{
				Log.WriteException(exc);
				AdminPanelUtils.SetPageErrorMessage(Page, exc.InnerException != null ? exc.InnerException.Message : exc.Message);
			}

			// The page number is restored after all branches, so a page just saved from the posted
			// HFPageInfo applies in the same request.
			if (AdminPanelUtils.LoadState("UsersPage", Page.Session) != null)
				uManagement.PageNumber = Int32.Parse(AdminPanelUtils.LoadState("UsersPage", Page.Session).ToString());
		}
		else
		{
			AdminPanelUtils.SetPageErrorMessage(Page, "<b>Database is not configured</b>. <br />Before creating domains and users, you need to configure database connection first. <br />Please navigate WebMail / Database Settings and configure database connection there.");
		}
	}

	/// <summary>
	/// The name must be a numeric account ID. If the account is its user's only account, the user
	/// is removed as well and the users are updated against the license count; otherwise only the
	/// account is deleted. An empty name does nothing, and only WebMailException is caught and
	/// shown here.
	/// </summary>
	public void DeleteWebMailUser(string name)
	{
		AdminPanelSettings settings = ((DefaultPage)Page).Settings;
		if (!string.IsNullOrEmpty(name))
		{
			try
			{
				int id_acct = Int32.Parse(name, System.Globalization.CultureInfo.InvariantCulture);
				Account acct = Account.LoadFromDb(id_acct, -1);
				if (acct.UserOfAccount.GetUserAccounts().Count == 1)
				{
					Account.DeleteFromDb(acct);
					User.DeleteUser(acct.IDUser);
					User.UpdateUsersByLicences(Utils.GetLicensesNum(settings.LicenseKey));
				}
				else
				{
					Account.DeleteFromDb(acct);
				}
			}
			catch (WebMailException exc)
			{
				Log.WriteException(exc);
				AdminPanelUtils.SetPageErrorMessage(Page, exc.InnerException != null ? exc.InnerException.Message : exc.Message);
			}	
		}
	}

	/// <summary>
	/// Dispatches on type: "xm" and "xmc" remove only the mail server mailbox named by name, "wm"
	/// only the WebMail account, and "xma" both, with name used as the account ID to find the
	/// mailbox login. Unknown types do nothing.
	/// </summary>
	public void DeleteUser(string name, string type, string domain)
	{
		switch (type)
		{
			case "xm":
			case "xmc":
				XMUser.DeleteUser(domain, name);
				break;
			case "wm":
				DeleteWebMailUser(name);
				break;
			case "xma":
				string mailboxName = string.Empty;
				int id = -1;
				// TryParse leaves id at 0 when name is not numeric; if no account is loaded, the
				// mailbox name stays empty.
				Int32.TryParse(name, out id);
				Account acct = Account.LoadFromDb(id, -1);
				if (acct != null)
				{
					mailboxName = acct.MailIncomingLogin;
				}
				
				XMUser.DeleteUser(domain, mailboxName);
				DeleteWebMailUser(name);
				break;
		}
	}
}
