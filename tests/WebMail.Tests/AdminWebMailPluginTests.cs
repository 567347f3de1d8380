using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>
	/// The WebMail settings plugin, behind the licence check: a throwaway copy of the site with an empty
	/// WebMailLite plugin folder (the code's own branch), logged in as the super admin.
	/// </summary>
	public class AdminWebMailPluginTests : IClassFixture<AdminWebMailPluginTests.Site>
	{
		public class Site : TestSite
		{
			public Site() : base(root => Directory.CreateDirectory(Path.Combine(root, "adminpanel", "plugins", "WebMailLite"))) { }
		}

		private readonly TestSite _site;
		private readonly string _settingsFile;

		public AdminWebMailPluginTests(Site site)
		{
			_site = site;
			_site.NewSession();
			_settingsFile = Path.Combine(_site.Root, "App_Data", "settings.xml");
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
		}

		/// <summary>
		/// Posts the page's form as a browser does (hidden, text and chosen values) with the fields whose
		/// ids end the given names changed, pressing the button whose id ends buttonId.
		/// </summary>
		private string Submit(string path, string html, string buttonId, params string[] idsAndValues)
		{
			return Submit(_site, path, html, buttonId, idsAndValues);
		}

		public static string Submit(TestSite site, string path, string html, string buttonId, params string[] idsAndValues)
		{
			Dictionary<string, string> form = new Dictionary<string, string>();
			foreach (Match m in Regex.Matches(html, "<input [^>]*>"))
			{
				string name = Regex.Match(m.Value, "name=\"([^\"]*)\"").Groups[1].Value;
				Match value = Regex.Match(m.Value, "value=\"([^\"]*)\"", RegexOptions.IgnoreCase);
				bool choice = Regex.IsMatch(m.Value, "type=\"(checkbox|radio)\"");
				if (name.Length == 0 || Regex.IsMatch(m.Value, "type=\"(submit|button)\"") || (choice && !m.Value.Contains("checked"))) continue;
				form[name] = value.Success ? WebUtility.HtmlDecode(value.Groups[1].Value) : (choice ? "on" : string.Empty);
			}
			foreach (Match m in Regex.Matches(html, "<select name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
			{
				Match option = Regex.Match(m.Groups[2].Value, "<option selected=\"selected\" value=\"([^\"]*)\"");
				if (option.Success) form[m.Groups[1].Value] = option.Groups[1].Value;
			}
			List<string> names = Regex.Matches(html, "name=\"([^\"]*)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
			Func<string, string> find = id => names.First(n => n.EndsWith("$" + id));
			for (int i = 0; i + 1 < idsAndValues.Length; i += 2)
			{
				form[find(idsAndValues[i])] = idsAndValues[i + 1];
			}
			form[find(buttonId)] = "1";
			return site.Post(path, form);
		}

		private static string Message(string html)
		{
			return AdminPanelTests.Message(html, "wm_error") + AdminPanelTests.Message(html, "wm_report");
		}

		[Fact]
		public void DatabaseScreen_TestsTheConnection_AndSaves()
		{
			string path = "adminpanel/default.aspx?plugin=WebMail&mode=db";
			string html = _site.Get(path);
			Assert.Contains("value=\"" + TestData.DbName + "\"", html);
			Assert.Equal("Connect successful!", Message(Submit(path, html, "test_btn")));
			Assert.Equal("Connect unsuccessful!", Message(Submit(path, html, "test_btn", "txtSqlPassword", "wrong")));

			Submit(path, html, "submit_btn", "txtSqlSrc", "localhost");
			Assert.Contains("<DbHost>localhost</DbHost>", File.ReadAllText(_settingsFile));
			Submit(path, html, "submit_btn", "txtSqlSrc", "127.0.0.1");

			string settings = File.ReadAllText(_settingsFile);
			File.WriteAllText(_settingsFile, settings.Replace("</Common>", "<UseCustomConnectionString>True</UseCustomConnectionString><DbCustomConnectionString>Server=127.0.0.1;Uid=nobody</DbCustomConnectionString></Common>"));
			try
			{
				html = Regex.Replace(_site.Get(path), "<input [^>]*useCS\"[^>]*>", m => m.Value.Replace(" checked=\"checked\"", ""));
				Assert.Equal("Connect successful!", Message(Submit(path, html, "test_btn")));
			}
			finally
			{
				File.WriteAllText(_settingsFile, settings);
			}
		}

		[Fact]
		public void DatabaseScreen_CreatesThe28TablesUnderTheNewPrefix_OnlyOnce()
		{
			string settings = File.ReadAllText(_settingsFile);
			File.WriteAllText(_settingsFile, Regex.Replace(settings, "<DbPrefix>\\s*</DbPrefix>|<DbPrefix />", "<DbPrefix>ct_</DbPrefix>"));
			try
			{
				string path = "adminpanel/default.aspx?plugin=WebMail&mode=db";
				string html = _site.Get(path);
				Assert.Equal("Tables created!", Message(Submit(path, html, "create_tables")));
				Assert.Equal(28L, TestData.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @db AND table_name LIKE 'ct\\_%'", "@db", TestData.DbName));
				Assert.Equal("Some tables exist. You must rename or remove it.", Message(Submit(path, html, "create_tables")));
			}
			finally
			{
				File.WriteAllText(_settingsFile, settings);
			}
		}

		[Fact]
		public void DatabaseScreen_CreatesNoTables_WhenTheChosenSettingsCannotBeSaved()
		{
			string settings = File.ReadAllText(_settingsFile);
			File.WriteAllText(_settingsFile, Regex.Replace(settings, "<DbPrefix>\\s*</DbPrefix>|<DbPrefix />", "<DbPrefix>ns_</DbPrefix>"));
			Process.Start("chattr", "+i " + _settingsFile).WaitForExit(); // root writes past a read-only mode
			try
			{
				string path = "adminpanel/default.aspx?plugin=WebMail&mode=db";
				Assert.Equal("Save unsuccessful!", Message(Submit(path, _site.Get(path), "create_tables", "txtSqlName", "chosen_db")));
				Assert.Equal(0L, TestData.Scalar("SELECT COUNT(*) FROM information_schema.tables WHERE table_name LIKE 'ns\\_%'"));
			}
			finally
			{
				Process.Start("chattr", "-i " + _settingsFile).WaitForExit();
				File.WriteAllText(_settingsFile, settings);
			}
		}

		[Theory]
		[InlineData("webmail", "SaveButton", "txtSiteName", "Renamed", "<SiteName>Renamed</SiteName>")]
		[InlineData("interface", "SubmitButton", "intMailsPerPage", "33", "<MailsPerPage>33</MailsPerPage>")]
		[InlineData("login", "SaveButton", "txtUseDomain", "example.test", "<DefaultDomainOptional>example.test</DefaultDomainOptional>")]
		[InlineData("addrbook", "SaveButton", "intGabType", "intGabTypeDomainWide", "<GlobalAddressBook>DomainWide</GlobalAddressBook>")]
		public void SettingsScreen_SavesToTheSettingsFile(string mode, string button, string field, string value, string element)
		{
			string path = "adminpanel/default.aspx?plugin=WebMail&mode=" + mode + "&filter=0";
			Assert.Equal("Save successful!", Message(Submit(path, _site.Get(path), button, field, value)));
			Assert.Contains(element, File.ReadAllText(_settingsFile));
			Assert.Contains("value=\"" + value + "\"" + (field.StartsWith("intGab") ? " checked" : ""), _site.Get(path));
		}

		[Fact]
		public void CommonSettingsOfADomain_SaveToItsRow_ResetCopiesTheCommonOnes()
		{
			long id = TestData.Sql("INSERT INTO awm_domains (name, site_name) VALUES ('seven.test', 'Seven')");
			string path = "adminpanel/default.aspx?plugin=WebMail&mode=webmail&filter=" + id;
			string html = _site.Get(path);
			Assert.Contains("value=\"Seven\"", html);

			Assert.Equal("Save successful!", Message(Submit(path, html, "SaveButton", "txtSiteName", "Seventh", "intIncomingMailProtocol", "pop3", "intOutgoingMailPort", "587")));
			Assert.Equal("Seventh", TestData.Scalar("SELECT site_name FROM awm_domains WHERE id_domain = @id", "@id", id));
			Assert.Equal(0, Convert.ToInt32(TestData.Scalar("SELECT settings_mail_protocol FROM awm_domains WHERE id_domain = @id", "@id", id)));
			Assert.Equal(587, Convert.ToInt32(TestData.Scalar("SELECT settings_mail_out_port FROM awm_domains WHERE id_domain = @id", "@id", id)));

			Submit(path, _site.Get(path), "ResetButton");
			Assert.Equal(143, Convert.ToInt32(TestData.Scalar("SELECT settings_mail_inc_port FROM awm_domains WHERE id_domain = @id", "@id", id)));
		}

		[Fact]
		public void LoginSettingsOfADomain_ResetShowsTheCommonModeOnly()
		{
			long id = TestData.Sql("INSERT INTO awm_domains (name, hide_login_mode) VALUES ('login.test', 5)");
			string path = "adminpanel/default.aspx?plugin=WebMail&mode=login&filter=" + id;
			string html = Submit(path, _site.Get(path), "ResetButton");
			Assert.Equal(0, Convert.ToInt32(TestData.Scalar("SELECT hide_login_mode FROM awm_domains WHERE id_domain = @id", "@id", id)));
			Assert.Equal(1, Regex.Matches(html, "name=\"loginMode\" checked").Count);
			Assert.DoesNotContain("intLoginAsConcatination\" type=\"checkbox\" checked", html);
		}

		[Fact]
		public void DebugScreen_EnablesTheLog_WhichTheViewerShowsAndClearEmpties()
		{
			_site.Get("adminpanel/default.aspx?plugin=WebMail");
			string path = "adminpanel/default.aspx?mode=debug";
			string html = _site.Get(path);
			Assert.Contains("logs/log.txt", html);
			Assert.Equal("Save successful!", Message(Submit(path, html, "SaveButton", "intEnableLogging", "on")));
			Assert.Contains("<EnableLogging>True</EnableLogging>", File.ReadAllText(_settingsFile));

			string db = "adminpanel/default.aspx?mode=db";
			Submit(db, _site.Get(db), "test_btn", "txtSqlPassword", "wrong");
			Assert.Contains("Access denied", _site.Get("adminpanel/plugins/WebMail/show_log.aspx"));
			Assert.Contains("Access denied", _site.Get("adminpanel/plugins/WebMail/show_log.aspx?mode=part"));

			Assert.Equal("Log clear successful!", Message(Submit(path, _site.Get(path), "ClearLogButton")));
			Assert.Contains("<pre></pre>", _site.Get("adminpanel/plugins/WebMail/show_log.aspx"));
		}
	}
}
