using System;
using System.IO;
using System.Text.RegularExpressions;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>
	/// The Users and Subadmins plugins, behind the licence check: a throwaway copy of the site with an
	/// empty WebMailLite plugin folder (the code's own branch), logged in as the super admin. The mail
	/// server is the stand-in on the copy's configuration folder, whose domain localhost is in the
	/// database as a mail server domain.
	/// </summary>
	public class AdminUsersTests : IClassFixture<AdminUsersTests.Site>
	{
		public class Site : TestSite
		{
			public readonly long LocalhostId;

			public Site() : base(root => Directory.CreateDirectory(Path.Combine(root, "adminpanel", "plugins", "WebMailLite")))
			{
				LocalhostId = TestData.Sql("INSERT INTO awm_domains (name, settings_mail_protocol, settings_mail_inc_host) VALUES ('localhost', 2, '127.0.0.1')");
			}
		}

		private const string Users = "adminpanel/default.aspx?plugin=Users";
		private const string Subadmins = "adminpanel/default.aspx?plugin=Subadmins";
		private readonly Site _site;
		private readonly string _mailUsers;

		public AdminUsersTests(Site site)
		{
			_site = site;
			_site.NewSession();
			_mailUsers = Path.Combine(_site.Root, "App_Data", "xmail", "mailusers.tab");
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
		}

		/// <summary>Posts a list action (select, sort, search, delete, enable, disable) as the list's script does.</summary>
		private string Act(string path, string html, string action, string value)
		{
			string prefix = path == Users ? "Users$userMngtID$" : "Subadmins$ctl00$";
			return _site.PostBack(path, html, prefix + "HFAction", action, prefix + "HFValue", value);
		}

		private string Submit(string path, string html, string button, params string[] idsAndValues)
		{
			return AdminWebMailPluginTests.Submit(_site, "adminpanel/" + path, html, button, idsAndValues);
		}

		private static string Message(string html)
		{
			return AdminPanelTests.Message(html, "wm_error") + AdminPanelTests.Message(html, "wm_report");
		}

		private static long AddAccount(string email, long idDomain)
		{
			long user = TestData.Sql("INSERT INTO a_users (deleted) VALUES (0)");
			return TestData.Sql("INSERT INTO awm_accounts (id_user, email, id_domain) VALUES (@u, @e, @d)", "@u", user, "@e", email, "@d", idDomain);
		}

		[Fact]
		public void List_PagesSortsAndSearchesTheSelectedDomain()
		{
			long id = TestData.Sql("INSERT INTO awm_domains (name, settings_mail_protocol) VALUES ('paged.test', 1)");
			for (int i = 1; i <= 25; i++) AddAccount(string.Format("u{0:00}@paged.test", i), id);
			string html = Act(Users, _site.Get(Users), "select", "wm_paged.test");
			Assert.Contains("DoSelectDomain('xma_localhost')", html);
			Assert.Contains("u01@paged.test", html);
			Assert.DoesNotContain("u21@paged.test", html);
			Assert.Contains("Page 1 of 2", html);

			html = _site.PostBack(Users, html, "Users$userMngtID$HFPageInfo", "2");
			Assert.Contains("u25@paged.test", html);
			Assert.DoesNotContain("u20@paged.test", html);

			html = Act(Users, html, "search", "u1");
			Assert.Contains("Search result for: \"<b>u1</b>\"", html);
			Assert.Contains("u10@paged.test", html);
			Assert.DoesNotContain("u21@paged.test", html);
			html = _site.Get("adminpanel/default.aspx?mode=close_search");

			html = Act(Users, html, "sort", "email");
			Assert.Matches("(?s)u25@paged.test.*u24@paged.test", html);
		}

		[Fact]
		public void List_SearchOverThreePages_ShowsTheLastPage()
		{
			long id = TestData.Sql("INSERT INTO awm_domains (name, settings_mail_protocol) VALUES ('many.test', 1)");
			for (int i = 1; i <= 45; i++) AddAccount(string.Format("m{0:00}@many.test", i), id);
			string html = Act(Users, Act(Users, _site.Get(Users), "select", "wm_many.test"), "search", "many");
			Assert.Contains("m45@many.test", _site.PostBack(Users, html, "Users$userMngtID$HFPageInfo", "3"));
			Assert.Contains("Page 3 of 3", _site.Get(Users));
		}

		[Fact]
		public void CreateInAMailServerDomain_AddsTheServerUserAndTheAccount()
		{
			Act(Users, _site.Get(Users), "select", "xma_localhost");
			string html = Submit("default.aspx?mode=new", _site.Get("adminpanel/default.aspx?mode=new"), "SubmitButton",
				"txtXmailLogin", "zoe", "txtXmailPassword", "zoepw");
			Assert.Equal("Create successful!", Message(html));
			Assert.Contains("zoe@localhost", html);
			Assert.Contains("\"localhost\"\t\"zoe\"\t", File.ReadAllText(_mailUsers));
			Assert.Equal(_site.LocalhostId, Convert.ToInt64(TestData.Scalar("SELECT id_domain FROM awm_accounts WHERE email = 'zoe@localhost' AND mail_protocol = 2 AND mail_inc_pass = 'zoepw'")));
		}

		[Fact]
		public void CreateInAMailServerDomain_FailedOrRefusedAccount_RemovesTheServerUserAgain()
		{
			string admin = "default.aspx?plugin=Server&mode=admin";
			Submit(admin, _site.Get("adminpanel/" + admin), "btnAddAcct", "textAdmName", "ned", "textAdmPassword", "nedpw");
			Act(Users, _site.Get(Users), "select", "xma_localhost");
			string html = Submit("default.aspx?mode=new", _site.Get("adminpanel/default.aspx?mode=new"), "SubmitButton",
				"txtXmailLogin", "pat", "txtXmailPassword", new string('p', 300));
			Assert.StartsWith("Failed to create new user account.", Message(html));
			Assert.DoesNotContain("\"pat\"", File.ReadAllText(_mailUsers));

			// a subadmin of localhost (also a control account) loses the domain while the form is open
			long ned = TestData.Sql("INSERT INTO awm_subadmins (login, password) VALUES ('ned', MD5('nedpw'))");
			TestData.Sql("INSERT INTO awm_subadmin_domains (id_admin, id_domain) VALUES (@a, @d)", "@a", ned, "@d", _site.LocalhostId);
			_site.NewSession();
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "ned", "nedpw");
			Act(Users, _site.Get(Users), "select", "xma_localhost");
			string form = _site.Get("adminpanel/default.aspx?mode=new");
			TestData.Sql("DELETE FROM awm_subadmin_domains WHERE id_admin = " + ned);
			html = Submit("default.aspx?mode=new", form, "SubmitButton", "txtXmailLogin", "nell", "txtXmailPassword", "n");
			Assert.StartsWith("Failed to create new user account.", Message(html));
			Assert.DoesNotContain("\"nell\"", File.ReadAllText(_mailUsers));
		}

		[Fact]
		public void WebMailUser_IsCreatedAndEdited_AMailServerUsersPasswordIsSetOnTheServer()
		{
			Act(Users, _site.Get(Users), "select", "wm_all");
			string html = Submit("default.aspx?mode=new", _site.Get("adminpanel/default.aspx?mode=new"), "SaveButton",
				"txtEmail", "walt@localhost", "txtIncomingLogin", "walt", "txtIncomingPassword", "waltpw");
			Assert.Equal("Create successful!", Message(html));
			string id = TestData.Scalar("SELECT id_acct FROM awm_accounts WHERE email = 'walt@localhost' AND mail_inc_host = '127.0.0.1' AND id_domain = 0").ToString();
			string edit = "default.aspx?mode=edit&uid=wm_" + id;
			html = _site.Get("adminpanel/" + edit);
			Assert.Contains("value=\"walt\"", html);
			Assert.Equal("Update successful!", Message(Submit(edit, html, "SaveButton", "txtIncomingPort", "993")));
			Assert.Equal(993, Convert.ToInt32(TestData.Scalar("SELECT mail_inc_port FROM awm_accounts WHERE id_acct = " + id)));
			Assert.Equal("waltpw", TestData.Scalar("SELECT mail_inc_pass FROM awm_accounts WHERE id_acct = " + id));

			Act(Users, _site.Get(Users), "select", "xma_localhost");
			Submit("default.aspx?mode=new", _site.Get("adminpanel/default.aspx?mode=new"), "SubmitButton", "txtXmailLogin", "xena", "txtXmailPassword", "a");
			id = TestData.Scalar("SELECT id_acct FROM awm_accounts WHERE email = 'xena@localhost'").ToString();
			edit = "default.aspx?mode=edit&uid=xma_" + id;
			string before = File.ReadAllText(_mailUsers);
			html = Submit(edit, _site.Get("adminpanel/" + edit), "SaveButton", "txtXmailPassword", "b");
			Assert.Equal("Update successful!", Message(html));
			Assert.NotEqual(before, File.ReadAllText(_mailUsers));
			Assert.Equal("b", TestData.Scalar("SELECT mail_inc_pass FROM awm_accounts WHERE id_acct = " + id));
		}

		[Fact]
		public void DisableEnableAndDelete_ChangeTheAccount_DeleteRemovesItFromTheServerToo()
		{
			string html = Act(Users, _site.Get(Users), "select", "xma_localhost");
			Submit("default.aspx?mode=new", _site.Get("adminpanel/default.aspx?mode=new"), "SubmitButton", "txtXmailLogin", "dora", "txtXmailPassword", "d");
			string uid = "xma_" + TestData.Scalar("SELECT id_acct FROM awm_accounts WHERE email = 'dora@localhost'");
			Func<object> deleted = () => TestData.Scalar("SELECT deleted FROM awm_accounts WHERE email = 'dora@localhost'");

			html = Act(Users, _site.Get(Users), "disable", uid);
			Assert.Equal(true, deleted());
			Assert.Contains("images/icons/U_disable.gif", html);
			Act(Users, html, "enable", uid);
			Assert.Equal(false, deleted());

			html = Act(Users, _site.Get(Users), "delete", uid);
			Assert.Equal("Update successful!", Message(html));
			Assert.DoesNotContain("dora@localhost", html);
			Assert.Null(deleted());
			Assert.DoesNotContain("\"dora\"", File.ReadAllText(_mailUsers));
			Assert.False(Directory.Exists(Path.Combine(_site.Root, "App_Data", "xmail", "domains", "localhost", "dora")));
		}

		[Fact]
		public void Subadmin_IsRefusedAnEmptyOrTakenLogin_LogsInAfterAnEditAndSeesOnlyItsDomain()
		{
			long id = TestData.Sql("INSERT INTO awm_domains (name, settings_mail_protocol) VALUES ('sub.test', 1)");
			AddAccount("sam@sub.test", id);
			AddAccount("lou@localhost", ((Site)_site).LocalhostId);
			string form = _site.Get("adminpanel/default.aspx?plugin=Subadmins&mode=new");
			Assert.Equal("Login can't be empty.", Message(Submit("default.aspx?mode=new", form, "SaveButton", "textSubAdminLogin", "")));
			Assert.Equal("Subadmin allready exists", Message(Submit("default.aspx?mode=new", form, "SaveButton", "textSubAdminLogin", "admin")));
			string html = Submit("default.aspx?mode=new", form, "SaveButton", "textSubAdminLogin", "subuser",
				"textSubAdminPassword", "subpw", "textDescription", "Sub domain", "selDomains", id.ToString());
			Assert.Equal("Subadmin saved successfully.", Message(html));
			Assert.Contains("Sub domain", html);
			Assert.Equal("Subadmin allready exists", Message(Submit("default.aspx?mode=new", form, "SaveButton", "textSubAdminLogin", "subuser")));

			string uid = TestData.Scalar("SELECT id_admin FROM awm_subadmins WHERE login = 'subuser'").ToString();
			string edit = "default.aspx?mode=edit&uid=" + uid;
			html = Submit(edit, _site.Get("adminpanel/" + edit), "SaveButton", "textDescription", "Renamed");
			Assert.Equal("Subadmin saved successfully.", Message(html));
			Assert.Contains("Renamed", Act(Subadmins, html, "search", "Ren"));
			Assert.Equal("Data too long for column 'description' at row 1", Message(Submit(edit, _site.Get("adminpanel/" + edit), "SaveButton", "textDescription", new string('d', 300))));

			_site.NewSession();
			html = AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "subuser", "subpw");
			Assert.DoesNotContain("plugin=Subadmins", html);
			html = _site.Get(Users);
			Assert.Contains("sam@sub.test", html);
			Assert.DoesNotContain("lou@localhost", html);
			Assert.DoesNotContain("DoSelectDomain('xma_localhost')", html);

			_site.NewSession();
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
			html = Act(Subadmins, _site.Get(Subadmins), "delete", uid);
			Assert.DoesNotContain("Renamed", html);
			Assert.Equal(0L, TestData.Scalar("SELECT COUNT(*) FROM awm_subadmin_domains WHERE id_admin = " + uid));
		}
	}
}
