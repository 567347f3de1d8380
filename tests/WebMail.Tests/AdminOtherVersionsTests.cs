using System;
using System.IO;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>
	/// The screens of another version where the admin panel has their places: the database update
	/// page, the WebMail plugin's calendar screen and the subadmins' domain screen, behind the licence
	/// check (a throwaway copy of the site with an empty WebMailLite plugin folder).
	/// </summary>
	public class AdminOtherVersionsTests : IClassFixture<AdminWebMailPluginTests.Site>
	{
		private readonly TestSite _site;

		public AdminOtherVersionsTests(AdminWebMailPluginTests.Site site)
		{
			_site = site;
			_site.NewSession();
		}

		private static long Count(string sql)
		{
			return Convert.ToInt64(TestData.Scalar(sql, "@db", TestData.DbName));
		}

		[Fact]
		public void UpdateDb_AddsTheMissingTablesAndColumns_OnlyAfterLogIn()
		{
			TestData.Sql("DROP TABLE acal_reminders, awm_subadmin_domains; ALTER TABLE awm_domains DROP COLUMN check_interval");
			const string tables = "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @db AND table_name IN ('acal_reminders', 'awm_subadmin_domains')";
			const string column = "SELECT COUNT(*) FROM information_schema.columns WHERE table_schema = @db AND table_name = 'awm_domains' AND column_name = 'check_interval'";

			Assert.DoesNotContain("Update is done!", _site.Get("adminpanel/modules/WebMail/updatedb.aspx"));
			Assert.Equal(0L, Count(tables) + Count(column));

			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
			Assert.Contains("Update is done!", _site.Get("adminpanel/modules/WebMail/updatedb.aspx"));
			Assert.Equal(3L, Count(tables) + Count(column));
		}

		[Fact]
		public void CalendarScreen_SavesTheOutlookSync_KeepingTheOtherValuesAsWritten()
		{
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
			string path = "adminpanel/default.aspx?plugin=WebMail&mode=calendar";
			string html = AdminWebMailPluginTests.Submit(_site, path, _site.Get(path), "SaveButton", "ch_EnableOutlookSync", "on");
			Assert.Contains("checked", html.Substring(html.IndexOf("ch_EnableOutlookSync")));
			string settings = File.ReadAllText(Path.Combine(_site.Root, "App_Data", "settings.xml"));
			Assert.Contains("<EnableOutlookSync>True</EnableOutlookSync>", settings);
			Assert.Contains("<ReqSmtpAuth>False</ReqSmtpAuth>", settings);
		}

		[Fact]
		public void DomainScreenOfSubadmins_SavesTheServersAndTheWebMailTab()
		{
			long id = TestData.Sql("INSERT INTO awm_domains (name, settings_mail_inc_host) VALUES ('other.test', 'imap.other.test')");
			AdminPanelTests.LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
			string path = "adminpanel/default.aspx?plugin=Subadmins&mode=view_subadmin&uid=" + id;
			string html = _site.Get(path);
			Assert.Contains("value=\"imap.other.test\"", html);

			AdminWebMailPluginTests.Submit(_site, path, html, "SaveButton", "chOverrideSettings", "on", "txtIncomingMail", "mail.other.test",
				"txtOutgoingPort", "587", "selMessagesPerPage", "50");
			const string row = "SELECT CONCAT_WS(' ', override_settings, settings_mail_inc_host, settings_mail_out_port, msgs_per_page) FROM awm_domains WHERE id_domain = @id";
			Assert.Equal("1 mail.other.test 587 50", TestData.Scalar(row, "@id", id));
		}
	}
}
