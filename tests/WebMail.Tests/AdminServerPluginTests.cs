using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>
	/// The mail server settings plugin, behind the licence check: a throwaway copy of the site with an
	/// empty WebMailLite plugin folder (the code's own branch), logged in as the super admin, the mail
	/// server being the stand-in on the copy's configuration folder.
	/// </summary>
	public class AdminServerPluginTests : IClassFixture<AdminServerPluginTests.Site>
	{
		public class Site : TestSite
		{
			public Site() : base(root => Directory.CreateDirectory(Path.Combine(root, "adminpanel", "plugins", "WebMailLite"))) { }
		}

		private const string Server = "adminpanel/default.aspx?plugin=Server&mode=";
		private readonly TestSite _site;
		private readonly string _config;

		public AdminServerPluginTests(Site site)
		{
			_site = site;
			_site.NewSession();
			_config = Path.Combine(_site.Root, "App_Data", "xmail");
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
		}

		private string Submit(string mode, string html, string button, params string[] idsAndValues)
		{
			return AdminWebMailPluginTests.Submit(_site, Server + mode, html, button, idsAndValues);
		}

		private static string Message(string html)
		{
			return AdminPanelTests.Message(html, "wm_error") + AdminPanelTests.Message(html, "wm_report");
		}

		[Fact]
		public void EachScreen_ShowsTheShippedServerTab()
		{
			Dictionary<string, string[]> shown = new Dictionary<string, string[]>
			{
				{ "smtp", new[] { "value=\"465\"", "mode=imap4\">IMAP4</a>", "id=\"Server_ctl00_box_EnableSMTP_TLS\" checked" } },
				{ "pop3", new[] { "value=\"995\"", "id=\"Server_ctl00_box_EnablePOP3_TLS\" checked" } },
				{ "imap4", new[] { "value=\"993\"" } },
				{ "mdomains", new[] { "value=\"mail.localhost\"" } },
				{ "errors", new[] { "value=\"1,2,4,8\"", "value=\"blackholes.example.org.:1,\"" } },
				{ "spam", new[] { "value=\"/usr/bin/clamscan\"", "id=\"Server_ctl00_box_BayesianFilter\" checked" } },
				{ "misc", new[] { "value=\"+X-Deliver-To,+Received,To,Cc\"" } },
				{ "logging", new[] { "id=\"Server_ctl00_box_LogSMTP\" checked" } },
				{ "admin", new[] { "value=\"6017\"", "<option value=\"admin\">admin</option>" } }
			};
			foreach (KeyValuePair<string, string[]> screen in shown)
			{
				string html = _site.Get(Server + screen.Key);
				Assert.Equal("", Message(html));
				foreach (string value in screen.Value) Assert.Contains(value, html.Replace("type=\"checkbox\" checked", "checked"));
			}
		}

		[Fact]
		public void ChangedValue_IsSavedInItsRow_OtherRowsAndCommentsStay()
		{
			string file = Path.Combine(_config, "server.tab");
			string shipped = File.ReadAllText(file);
			Assert.Equal("Update successful!", Message(Submit("smtp", _site.Get(Server + "smtp"), "VarsSave", "var_SmtpPort", "2525")));
			Assert.Equal(shipped.Replace("\"SmtpPort\"\t\"25\"", "\"SmtpPort\"\t\"2525\""), File.ReadAllText(file));

			Submit("errors", _site.Get(Server + "errors"), "VarsSave", "check_CustMapsList", "on", "var_CustMapsList", "maps.example.org.:1,");
			Assert.Contains("\n\"CustMapsList\"\t\"maps.example.org.:1,\"\n", File.ReadAllText(file));

			Submit("smtp", _site.Get(Server + "smtp"), "VarsSave", "var_SmtpPort", "25");
			Submit("errors", _site.Get(Server + "errors"), "VarsSave", "check_CustMapsList", "", "var_CustMapsList", "blackholes.example.org.:1,");
			Assert.Equal(shipped, File.ReadAllText(file));
		}

		[Fact]
		public void SpamBlockingOff_CommentsOutTheSpamFilterLines_OnRestoresThem()
		{
			string file = Path.Combine(_config, "filters.in.tab");
			Assert.Equal("Update successful!", Message(Submit("spam", _site.Get(Server + "spam"), "VarsSave", "box_BayesianFilter", "")));
			Assert.Contains("\n#\"*\"\t\"*\"\t\"0.0.0.0/0\"\t\"0.0.0.0/0\"\t\"spamfilter.tab\"", File.ReadAllText(file));
			Assert.Contains("\n\"*\"\t\"*\"\t\"0.0.0.0/0\"\t\"0.0.0.0/0\"\t\"antivirus.tab\"", File.ReadAllText(file));

			Submit("spam", _site.Get(Server + "spam"), "VarsSave", "box_BayesianFilter", "on", "xmAntiVirusInputReturn", "2");
			Assert.Contains("\n\"*\"\t\"*\"\t\"0.0.0.0/0\"\t\"0.0.0.0/0\"\t\"spamfilter.tab\"", File.ReadAllText(file));
			Assert.Contains("AntivirusReturn=2", File.ReadAllText(Path.Combine(_config, "filters", "axav.ini")));
		}

		[Fact]
		public void ControlAccounts_AreAddedAndDeleted_TheAdminsOwnPasswordKeepsItsSession()
		{
			string file = Path.Combine(_config, "ctrlaccounts.tab");
			string html = Submit("admin", _site.Get(Server + "admin"), "btnAddAcct", "textAdmName", "ops", "textAdmPassword", "opspw");
			Assert.Equal("Account is Add!", Message(html));
			Assert.Contains("<option value=\"ops\">ops</option>", html);
			new XMailAdminProxy.XMLayer(_config, "ops", "opspw").Login();

			html = Submit("admin", html, "btnDelAcct", "AccountsListDDL", "ops");
			Assert.Equal("Account is Delete!", Message(html));
			Assert.DoesNotContain("<option value=\"ops\">", html);
			Assert.DoesNotContain("\"ops\"", File.ReadAllText(file));

			try
			{
				Assert.Equal("Pasword Save!", Message(Submit("admin", html, "btnNewPass", "AccountsListDDL", "admin", "txtNewPassword", "secret")));
				Assert.Equal("", Message(_site.Get(Server + "spam")));
			}
			finally
			{
				Submit("admin", _site.Get(Server + "admin"), "btnNewPass", "AccountsListDDL", "admin", "txtNewPassword", "12345");
			}
			new XMailAdminProxy.XMLayer(_config, "admin", "12345").Login();
		}

		[Fact]
		public void AdminOptions_SaveThePostmasterAndTheAdvancedOptions()
		{
			string settings = Path.Combine(_site.Root, "App_Data", "adminpanel", "settings.xml");
			string html = Submit("admin", _site.Get(Server + "admin"), "VarsSave", "var_PostMaster", "boss@localhost", "check_DisplayAdvancedOptions", "on");
			Assert.Equal("Update successful!", Message(html));
			Assert.Contains("value=\"boss@localhost\"", html);
			Assert.Contains("\"PostMaster\"\t\"boss@localhost\"", File.ReadAllText(Path.Combine(_config, "server.tab")));
			Assert.Contains("<advancedoptions>1</advancedoptions>", File.ReadAllText(settings));
			Assert.Contains("mode=misc", _site.Get(Server + "smtp"));
		}

		[Fact]
		public void LogViewer_PrintsTheDaysLastLogOfTheService()
		{
			string logs = Path.Combine(_config, "logs");
			string today = DateTime.Now.ToString("yyyyMMdd");
			Assert.Equal("No Log", _site.Get("adminpanel/plugins/Server/Log.aspx?mode=smtp"));
			File.WriteAllText(Path.Combine(logs, "smtp-" + today + "0000"), "early\n");
			File.WriteAllText(Path.Combine(logs, "smtp-" + today + "1200"), "late\n");
			File.WriteAllText(Path.Combine(logs, "smtp-20000101" + "1200"), "old\n");
			File.WriteAllText(Path.Combine(logs, "pop3-20000101" + "1200"), "old\n");

			HttpResponseMessage response = _site.Send(HttpMethod.Get, "adminpanel/plugins/Server/Log.aspx?mode=smtp");
			Assert.Equal("text/plain", response.Content.Headers.ContentType.MediaType);
			Assert.Equal("late\n", response.Content.ReadAsStringAsync().Result);
			Assert.Equal("No Log", _site.Get("adminpanel/plugins/Server/Log.aspx?mode=pop3"));

			_site.NewSession();
			Assert.Equal("Authentication failed", _site.Get("adminpanel/plugins/Server/Log.aspx?mode=smtp"));
		}
	}
}
