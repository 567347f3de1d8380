/*
 * The admin panel's host page (adminpanel/default.aspx). Without a login in the session it shows
 * the login form: the super admin logs in with the login and password of the admin panel's
 * settings, a subadmin with a login of the subadmins table. Logged in, it loads the plugin of
 * ?plugin=<ID> (else the one of the session, else the first one) from plugins/<ID>/main.ascx
 * when the plugin can load, and shows the menu of the plugins that can.
 */
using System;
using System.IO;
using System.Text;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebMail;

public class DefaultPage : Page
{
	protected PlaceHolder LoginPlaceHolder;
	protected PlaceHolder AdminPlaceHolder;
	protected PlaceHolder PluginPlaceHolder;
	protected HtmlInputText txtLogin;
	protected HtmlInputPassword txtPassword;
	protected Button LoginButton;

	/// <summary>Menu links of the plugins that can load.</summary>
	protected string Menu = string.Empty;

	private string _body = string.Empty;
	/// <summary>Attributes of the body tag.</summary>
	public string Body
	{
		get { return _body; }
		set { _body = value; }
	}

	private AdminPanelSettings _settings;
	public AdminPanelSettings Settings
	{
		get
		{
			if (_settings == null)
			{
				_settings = new AdminPanelSettings();
				_settings.Load();
			}
			return _settings;
		}
	}

	protected string PageErrorMessage
	{
		get { return Items[AdminPanelUtils.PageErrorMessageKey] as string; }
	}

	protected string PageReportMessage
	{
		get { return Items[AdminPanelUtils.PageReportMessageKey] as string; }
	}

	protected void Page_Load(object sender, EventArgs e)
	{
		if (Request.QueryString["logout"] != null)
		{
			Session.Abandon();
			Response.Redirect("default.aspx", false);
			return;
		}
		bool loggedIn = Session["AUTH"] != null;
		LoginPlaceHolder.Visible = !loggedIn;
		AdminPlaceHolder.Visible = loggedIn;
		if (!loggedIn)
		{
			return;
		}
		AdminPanelUtils.ShowReportAndReportMessages(this);

		string requested = Request.QueryString["plugin"] ?? Session["pluginID"] as string;
		string[] folders = Directory.GetDirectories(MapPath("plugins"));
		Array.Sort(folders, StringComparer.Ordinal);
		AdminPanelMainPlugin current = null;
		StringBuilder menu = new StringBuilder();
		foreach (string folder in folders)
		{
			string id = Path.GetFileName(folder);
			if (!File.Exists(Path.Combine(folder, "main.ascx")))
			{
				continue;
			}
			AdminPanelMainPlugin plugin = (AdminPanelMainPlugin)LoadControl("plugins/" + id + "/main.ascx");
			plugin.Page = this;
			if (!plugin.CanLoadPlugin())
			{
				continue;
			}
			menu.AppendFormat("<a href=\"default.aspx?plugin={0}\">{0}</a> ", id);
			if (current == null || id == requested)
			{
				current = plugin;
			}
		}
		Menu = menu.ToString();
		if (current != null)
		{
			current.ID = current.PluginID;
			PluginPlaceHolder.Controls.Add(current);
			Session["pluginID"] = current.PluginID;
			current.InitPlugin();
		}
	}

	/// <summary>A page that redirects keeps its messages for the next one.</summary>
	protected override void OnPreRender(EventArgs e)
	{
		base.OnPreRender(e);
		if (Response.RedirectLocation != null)
		{
			if (PageErrorMessage != null) AdminPanelUtils.SaveState("SessPageErrorMessage", PageErrorMessage, Session);
			if (PageReportMessage != null) AdminPanelUtils.SaveState("SessPageReportMessage", PageReportMessage, Session);
		}
	}

	protected void LoginButton_Click(object sender, EventArgs e)
	{
		string login = txtLogin.Value;
		string password = AdminPanelUtils.EncryptPassword(txtPassword.Value);
		try
		{
			if (login == Settings.User && password == Settings.Password)
			{
				Session["AUTH"] = login;
			}
			else
			{
				Subadmin subadmin = Subadmin.GetSubadmin(login);
				if (subadmin != null && password == subadmin.Password)
				{
					Session["AUTH"] = login;
					Session["AdminID"] = subadmin.ID;
				}
			}
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
		}
		if (Session["AUTH"] == null)
		{
			AdminPanelUtils.SetPageErrorMessage(this, "Wrong login or password.");
			return;
		}
		Session["Password"] = txtPassword.Value;
		Response.Redirect(Request.RawUrl, false);
	}
}
