using System;
using System.IO;
using System.Text.RegularExpressions;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>The shipped admin panel (no licence key, no WebMailLite plugin) in a throwaway copy.</summary>
	public class AdminPanelTests : IClassFixture<AdminPanelTests.Site>
	{
		public class Site : TestSite
		{
			public Site() : base(null) { }
		}

		private readonly TestSite _site;

		public AdminPanelTests(Site site)
		{
			_site = site;
			_site.NewSession();
		}

		public static string LogIn(TestSite site, string path, string login, string password)
		{
			return site.PostBack(path, site.Get(path), "txtLogin", login, "txtPassword", password, "LoginButton", "Log in");
		}

		public static string Message(string html, string cssClass)
		{
			return Regex.Match(html, "class=\"" + cssClass + "\">([^<]*)<").Groups[1].Value;
		}

		[Fact]
		public void LogIn_RefusesWrongPassword_AdminsGetTheirPlugins_SignOutEnds()
		{
			Assert.Contains("name=\"txtLogin\"", _site.Get("adminpanel/default.aspx"));

			string html = LogIn(_site, "adminpanel/default.aspx", "admin", "wrong");
			Assert.Equal("Wrong login or password.", Message(html, "wm_error"));
			Assert.Contains("name=\"txtLogin\"", html);
			Assert.DoesNotContain("txtLicenseKey", html);

			TestData.Sql("INSERT INTO awm_subadmins (login, password) VALUES ('sub', MD5('subpass'))");
			html = LogIn(_site, "adminpanel/default.aspx", "sub", "subpass");
			Assert.Contains("Sign out", html);
			Assert.DoesNotContain("txtLicenseKey", html);

			_site.NewSession();
			html = LogIn(_site, "adminpanel/default.aspx", "admin", "12345");
			Assert.Contains("<a href=\"default.aspx?plugin=LicenseKey\">", html);
			Assert.Contains("name=\"txtLicenseKey\"", html);

			html = _site.Get("adminpanel/default.aspx?logout=1");
			Assert.Contains("name=\"txtLogin\"", html);
			Assert.Contains("name=\"txtLogin\"", _site.Get("adminpanel/default.aspx?plugin=LicenseKey"));
		}

		[Fact]
		public void PluginUrl_WithoutLoginShowsLoginForm_AfterLoginThePlugin_GatedOnesNot()
		{
			string html = _site.Get("adminpanel/default.aspx?plugin=LicenseKey&mode=license");
			Assert.Contains("name=\"txtLogin\"", html);
			Assert.DoesNotContain("txtLicenseKey", html);

			html = LogIn(_site, "adminpanel/default.aspx?plugin=LicenseKey&mode=license", "admin", "12345");
			Assert.Contains("name=\"txtLicenseKey\"", html);
			Assert.DoesNotContain("name=\"txtLogin\"", html);

			html = _site.Get("adminpanel/default.aspx?plugin=WebMail&mode=db");
			Assert.DoesNotContain("href=\"default.aspx?plugin=WebMail\"", html);
			Assert.Contains("href=\"default.aspx?plugin=LicenseKey\"", html);
		}

		[Fact]
		public void LicenceKey_EmptyAndMadeUpKeysAreRefused_TheKeyIsSaved()
		{
			string path = "adminpanel/default.aspx?plugin=LicenseKey";
			string html = LogIn(_site, path, "admin", "12345");
			string save = Regex.Match(html, "name=\"([^\"]*SaveButton)\"").Groups[1].Value;

			html = _site.PostBack(path, html, "txtLicenseKey", "", save, "Save");
			Assert.Contains("Please specify trial or permanent license key here.", html);

			html = _site.PostBack(path, html, "txtLicenseKey", "MADE-UP-KEY-0001", save, "Save");
			Assert.Contains("License Key is invalid", html);
			Assert.Contains("value=\"MADE-UP-KEY-0001\"", html);
			Assert.Contains("<licensekey>MADE-UP-KEY-0001</licensekey>",
				File.ReadAllText(Path.Combine(_site.Root, "App_Data", "adminpanel", "settings.xml")));
			Assert.DoesNotContain("href=\"default.aspx?plugin=WebMail\"", html);
		}
	}
}
