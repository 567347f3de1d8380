/*
 * Discovers and loads admin-panel modules, and implements the Users module that lists, creates,
 * edits, deletes, enables and disables mail accounts. GetModules scans each subfolder of the
 * modules folder for a main.ascx and loads it as a Module. It keeps a module only if CanLoadModule
 * approves, calling InitModule before adding it. The Users module builds its page from users.ascx
 * plus a create or edit control chosen by the query string. On postback it reads an action and a
 * value from hidden fields inside that list control. Sort order, search condition, selected domain
 * and page number persist between requests in session state, and every action ends in a redirect
 * back to the users list.
 */
using System;

using System.IO;

using System.Web.UI;
using System.Web.UI.WebControls;

using System.Web;

using WebMail;

public class Module : UserControl
{
    protected string _id;
    protected string _caption;
    protected string _target;
    protected string _folderName;
    protected int _order;

    public string ModuleID { get { return _id; } set { _id = value; } }
    public string Caption { get { return _caption; } set { _caption = value; } }
    public string Target { get { return _target; } set { _target = value; } }
    public string FolderName { get { return _folderName; } set { _folderName = value; } }
    public int Order { get { return _order; } set { _order = value; } }
    
    public virtual void InitModule ()
    {
    }

    /// <summary>
    /// The base refuses to load, so a module folder is used only when its control overrides this to
    /// return true.
    /// </summary>
    public virtual bool CanLoadModule ()
    {
        return false;
    }

    #region static methods
    public static ModuleCollection GetModules(string rootFolder, UserControl ctrl)
    {
        ModuleCollection modules = new ModuleCollection();

        string moduleFolder = Path.Combine (rootFolder, "modules");
        DirectoryInfo modulesFolder = new DirectoryInfo(moduleFolder);
        DirectoryInfo[] moduleList = modulesFolder.GetDirectories();

        modules.Clear();
        foreach (DirectoryInfo moduleFolderInfo in moduleList)
        {
            if (IsModuleExist(moduleFolderInfo.FullName))
            {
                // The existence check uses rootFolder on disk, while LoadControl resolves this
                // path relative to ctrl, so both must point at the same modules folder. The cast
                // fails if main.ascx does not inherit Module.
                Module module = (Module)ctrl.LoadControl ("../modules/" + moduleFolderInfo.Name + "/main.ascx");
                if (module.CanLoadModule())
                {
                    module.InitModule();
                    modules.Add(module);
                }
            }
        }

        return modules;
    }

    /// <summary>
    /// Returns true when the folder holds main.ascx. Any exception, such as one from an invalid
    /// path, is logged and rethrown rather than treated as false.
    /// </summary>
    public static bool IsModuleExist(string pluginFolder)
    {
        try
        {
            if (File.Exists(Path.Combine(pluginFolder, "main.ascx")))
            {
                return true;
            }
        }
        catch (Exception e)
        {
            Log.WriteException (e);
            throw;
        }

        return false;
    }
    #endregion

    #region ICompare
    public int CompareTo (object obj)
    {
        // A null argument sorts before this module; modules with equal Order compare as equal.
        if (obj == null) return 1;
        Module modObj = obj as Module;
        if (Order < modObj.Order) return -1;
        if (Order == modObj.Order ) return 0;
        if (Order > modObj.Order) return 1;
        return 1;
    }
    #endregion
}

public class ModulesUsersMain : Module
{
    protected PlaceHolder ContentPlaceHolder;

    #region constructor
    /// <summary>
    /// Fixes the Users module's identity; Order 3 sets its position among modules compared by
    /// CompareTo.
    /// </summary>
    protected ModulesUsersMain()
    {
        ModuleID = "Users";
        FolderName = "Users";
        Caption = "Users";
        Order = 3;
    }

    public override bool CanLoadModule()
    {
        // The module appears only when the cached site settings hold a license key that
        // ValidationLicenseKey accepts.
        Settings settings = new SettingsCreator().Create();
        return AdminPanelUtils.ValidationLicenseKey(settings.Common.LicenseKey);
    }
    #endregion

    #region events

    protected void Page_Load(object sender, EventArgs e)
    {
        ((DefaultPage)this.Page).Body = " onresize=\"ResizeElements('all');\"";

        AdminPanelUtils.ShowReportAndReportMessages(Page);
        

        // Everything below needs a configured database; otherwise only the error message at the
        // end is shown.
        if (AdminPanelUtils.CheckDB())
        {
            string mode = Request.QueryString["mode"];
            string filter = Request.QueryString["filter"];

            // The user list control is created on every request, because the create and edit
            // controls and the postback hidden fields are all found inside it by id.
            var UserMngt = LoadControl("users.ascx") as user_management;
            if(UserMngt  != null) 
            {
                var asc = Request.QueryString["asc"];
                if (!string.IsNullOrEmpty(asc))
                {
                    // The comparison ignores case, so asc=TRUE gives true and any other nonempty
                    // value, such as yes, gives false. With no asc parameter the control keeps its
                    // own default.
                    UserMngt.Asc = string.Compare(asc, "true", true, System.Globalization.CultureInfo.InvariantCulture) == 0 ? true : false;
                }
                var order = Request.QueryString["order"];
                if (!string.IsNullOrEmpty(order))
                {
                    UserMngt.OrderBy = order;
                }
                UserMngt.ID = "userMngtID";
                ContentPlaceHolder.Controls.Add(UserMngt);
            }

            try
            {
                if (string.IsNullOrEmpty(mode))
                {
                    mode = "users";
                }

                if (mode == "new")
                {
                    // The selected domain comes from session. A value of "5" selects create.ascx,
                    // while a missing, zero or non-numeric value leaves selectedDomainID at 0 and selects
                    // create-ex.ascx. The filter parameter is saved to session only further down,
                    // so it affects the next request, not this choice.
                    var iDomainID = AdminPanelUtils.LoadState("selectedDomain", Page.Session);
                    int selectedDomainID = 0;
                    if (iDomainID != null)
                    {
                        int.TryParse(iDomainID.ToString(), out selectedDomainID);
                    }
                    if (selectedDomainID > 0)
                    {
                        var Create = LoadControl("create.ascx") as user_create;
                        if (Create != null)
                        {
                            Create.ID = "userDetailsID";
                            UserMngt.FindControl("PlaceHolderUser").Controls.Add(Create);
                        }
                    }
                    else
                    {
                        var Create = LoadControl("create-ex.ascx") as WebMail.adminpanel.modules.Users.create_ex;
                        if(Create != null) 
                        {
                            Create.ID = "userDetailsID";
                            UserMngt.FindControl("PlaceHolderUser").Controls.Add(Create);
                        }
                    }
                }
                else if (mode == "edit")
                {
                    string uid = Request.QueryString["uid"];
                    if (uid != null && uid.Length > 0)
                    {
                        try
                        {
                            var Edit = LoadControl("edit.ascx") as user_webmail_edit;
                            if (Edit != null)
                            {
                                // int.TryParse writes 0 on failure, so uid=abc gives AccountID 0,
                                // not -1.
                                int accountID = -1;
                                int.TryParse(uid, out accountID);
                                Edit.AccountID = accountID;
                                Edit.ID = "userDetailsID";
                                UserMngt.FindControl("PlaceHolderUser").Controls.Add(Edit);
                            }
                        }
                        catch (Exception eException)
                        {
                            Log.WriteException(eException);
                            AdminPanelUtils.SetPageErrorMessage(Page, eException.InnerException != null ? eException.InnerException.Message : eException.Message);
                        }
                    }
                }
                else if (mode == "delete")
                {
                    string uid = Request.QueryString["uid"];
                    if (uid != null && uid.Length > 0)
                    {
                        int accountID = -1;
                        int.TryParse(uid, out accountID);
                        // Redirect with true ends the request, so the filter handling and page
                        // restore below do not run for delete or close_search.
                        DeleteUser(accountID);
                    }

                    Response.Redirect("default.aspx?mode=users", true);
                }else if(mode == "close_search")
                {
                    // Clearing the saved condition ends the search view.
                    AdminPanelUtils.SaveState ("wm_adm_um_condition", "", Page.Session);
                    Response.Redirect("default.aspx?mode=users", true);
                }

                if (!string.IsNullOrEmpty(filter))
                {
                    AdminPanelUtils.SaveState("selectedDomain", filter, Page.Session);
                }

                //Only Postbacks....
                if (Page.IsPostBack)
                {
                    String action = String.Empty;
                    String value = String.Empty;

                    //Save Current Page number
                    if (Request[UserMngt.FindControl("HFPageInfo").UniqueID] != null)
                    {
                        AdminPanelUtils.SaveState("UsersPage", Request[UserMngt.FindControl("HFPageInfo").UniqueID].ToString(), Page.Session);
                        action = Request[UserMngt.FindControl("HFAction").UniqueID].ToString();
                        value = Request[UserMngt.FindControl("HFValue").UniqueID].ToString();
                    }

                    switch (action)
                    {
                        case "search":
                            //Save Search Condition
                            AdminPanelUtils.SaveState("wm_adm_um_condition", value, Page.Session);
                            // Redirect with false lets the rest of Page_Load run before the
                            // response ends.
                            Response.Redirect("default.aspx?mode=users", false);
                            break;

                        case "sort":
                            //Cahnge Sort Order :
                            if (value != "")
                            {
                                AdminPanelUtils.SaveState("wm_adm_um_order", value, Page.Session);
                                // Each sort postback flips the stored direction. With nothing
                                // stored, the current value counts as true, so the first sort sets
                                // it to false. The flag is kept in Session directly, under a
                                // different key from the order column.
                                var asc = Session["wm_adm_umAsc"] != null ? bool.Parse(Session["wm_adm_umAsc"].ToString()) : true;
                                Session["wm_adm_umAsc"] = !asc;
                                Response.Redirect(Request.RawUrl,false);
                            }
                            break;

                        case "select":
                            if (value != "")
                            {
                                AdminPanelUtils.SaveState("selectedDomain", value, Page.Session);
                                // Switching domains resets paging to the first page.
                                AdminPanelUtils.SaveState("UsersPage", "1", Page.Session);
                                Response.Redirect("default.aspx?mode=users", false);
                            }
                            break;

                        case "delete":
                            try
                            {
                                // Value is a comma-separated id list, so "12,x" deletes account 12
                                // and then calls DeleteUser with 0. An exception from any id stops
                                // the loop and reports failure, though ids before it stay deleted.
                                // WebMailException is handled inside DeleteUser and does not reach
                                // this catch.
                                string[] acct = value.Split(',');
                                foreach (string strid_acct in acct)
                                {
                                    int intid_acct = -1;
                                    int.TryParse(strid_acct, out intid_acct);
                                    DeleteUser(intid_acct);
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
                            string[] id_accts = value.Split(',');
                            foreach (string strid_acct in id_accts)
                            {
                                int intid_acct = -1;
                                int.TryParse(strid_acct, out intid_acct);
                                Account acct = Account.GetAccount(intid_acct);
                                // Disable marks each account Deleted, enable clears that same
                                // flag, and Update(false) stores the change.
                                acct.Deleted = true;
                                if (action == "enable")
                                {
                                    acct.Deleted = false;
                                }

                                acct.Update(false);
                            }
                            Response.Redirect("default.aspx?mode=users", false);
                            break;
                    }
                }
            }
            catch (Exception eException)
            {
                Log.WriteException(eException);
                AdminPanelUtils.SetPageErrorMessage(Page, eException.InnerException != null ? eException.InnerException.Message : eException.Message);
            }

            // Restores the page number saved from HFPageInfo or reset by select. int.Parse throws
            // if the stored text is not a number, and this is outside the try above.
            if (AdminPanelUtils.LoadState("UsersPage", Page.Session) != null)
            {
                UserMngt.PageNumber = int.Parse(AdminPanelUtils.LoadState("UsersPage", Page.Session).ToString());
            }
        }
        else
        {
            string sMess = "<b>Database is not configured</b>. <br />Before creating domains and users, you need to configure database connection first. <br />Please navigate WebMail / Database Settings and configure database connection there.";
            AdminPanelUtils.SetPageErrorMessage(Page, sMess);
        }
    }

    /// <summary>
    /// Deletes every account returned for the owning user, then the user itself, then has
    /// User.UpdateUsersByLicences apply the licence count from the cached key. Only
    /// WebMailException is caught and shown on the page; other exceptions reach the caller.
    /// </summary>
    public void DeleteUser(int id_acct)
    {
        Settings settings = new SettingsCreator().Create();
        try
        {
            Account acct = Account.GetAccount(id_acct);

            AccountCollection accts = acct.UserOfAccount.GetUserAccounts();

            foreach (Account ac in accts) //delete aliases
            {
                ac.Delete();
            }
            acct.DeleteUser();

            User.UpdateUsersByLicences(Utils.GetLicensesNum(settings.Common.LicenseKey));
        }
        catch(WebMailException e)
        {
            Log.WriteException(e);
            AdminPanelUtils.SetPageErrorMessage(Page, e.InnerException != null ? e.InnerException.Message : e.Message);
        }
    }
    #endregion
}
