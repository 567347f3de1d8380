using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>
	/// The site with a mail archive (the folder archive.xml names, App_Data/archive) of three messages in
	/// two domains on three days, and a third domain with no messages.
	/// </summary>
	public class ArchiveSite : IDisposable
	{
		public readonly TestSite Site = new TestSite(root =>
		{
			Write(root, "example.com/2024-03/05/alice/IN/m1.eml", "bob@example.com", "alice@example.com", "Quarterly report");
			Write(root, "example.com/2024-03/06/bob/OUT/m2.eml", "bob@example.com", "carol@example.org", "Lunch plans");
			Write(root, "example.org/2024-03/07/carol/IN/m3.eml", "dave@example.net", "carol@example.org", "Invoice 42");
			Directory.CreateDirectory(Path.Combine(root, "App_Data", "archive", "r&d.example"));
		});

		private static void Write(string root, string path, string from, string to, string subject)
		{
			string file = Path.Combine(root, "App_Data", "archive", path);
			Directory.CreateDirectory(Path.GetDirectoryName(file));
			File.WriteAllText(file, "From: " + from + "\r\nTo: " + to + "\r\nSubject: " + subject + "\r\nDate: Tue, 05 Mar 2024 10:00:00 +0000\r\n\r\nBody of " + subject + "\r\n");
		}

		public void Dispose()
		{
			Site.Dispose();
		}
	}

	public class ArchiveTests : IClassFixture<ArchiveSite>
	{
		private const string Viewer = "WebMailPro/webmail.aspx";
		private readonly TestSite site;

		public ArchiveTests(ArchiveSite fixture)
		{
			site = fixture.Site;
		}

		private string LogIn(string password)
		{
			site.NewSession();
			return site.PostBack("Login.aspx", site.Get("Login.aspx"), "login", "admin", "password", password, "btnLogin", "Log in");
		}

		/// <summary>The archive files of the messages the search form lists (from the ids of their lines).</summary>
		private string[] Search(params string[] fields)
		{
			string[] form = { "searchSubject", "", "searchFrom", "", "searchTo", "", "searchText", "",
				"dateFromCal_input", "1 Mar 2024", "dateToCal_input", "31 Mar 2024", "searchDomain", "All" };
			string list = site.PostBack(Viewer, site.Get(Viewer), form.Concat(fields).ToArray());
			return Regex.Matches(list, "<tr id=\"-1----([^\"]*)-----1-----1-----1\"").Cast<Match>()
				.Select(m => WebUtility.HtmlDecode(m.Groups[1].Value)).ToArray();
		}

		private static string[] Names(string[] files)
		{
			return files.Select(Path.GetFileName).OrderBy(n => n).ToArray();
		}

		[Fact]
		public void WithoutLoginThePagesSendToLogin_AWrongPasswordIsRefused_TheRightOneOpensTheViewer()
		{
			site.NewSession();
			foreach (string page in new[] { Viewer, "WebMailPro/download_message.aspx?id=x----/etc/hostname" })
			{
				Assert.Equal("/Login.aspx", site.Send(System.Net.Http.HttpMethod.Get, page).RequestMessage.RequestUri.AbsolutePath);
			}

			Assert.Contains("Wrong login or password.", LogIn("wrong"));
			Assert.DoesNotContain("searchDomain", site.Get(Viewer));

			string viewer = LogIn("12345");
			Assert.Contains("<option value=\"example.com\">", viewer);
			Assert.Contains("<option value=\"example.org\">", viewer);
		}

		[Fact]
		public void ADomainsNameShowsAsText()
		{
			Assert.Contains("<option value=\"r&amp;d.example\">r&amp;d.example", LogIn("12345"));
		}

		[Fact]
		public void SearchFindsBySubject_ByDomain_AndByDays()
		{
			LogIn("12345");
			Assert.Equal(new[] { "m1.eml" }, Names(Search("searchSubject", "quarterly")));
			Assert.Equal(new[] { "m3.eml" }, Names(Search("searchDomain", "example.org")));
			Assert.Equal(new[] { "m2.eml", "m3.eml" }, Names(Search("dateFromCal_input", "6 Mar 2024", "dateToCal_input", "7 Mar 2024")));
			Assert.Empty(Search("searchText", "no such text"));
		}

		[Fact]
		public void ADateThatDoesNotParseSearchesUpToNow()
		{
			LogIn("12345");
			Assert.Equal(new[] { "m1.eml", "m2.eml", "m3.eml" }, Names(Search("dateToCal_input", "10 Mrach 2025")));
		}

		[Fact]
		public void TheSettingsSaveThePath_AndSwitchTheArchivingFilterLine()
		{
			const string Settings = "WebMailPro/settings.aspx", Prefix = "_Control_SettingsCommon$";
			string archiveXml = Path.Combine(site.Root, "App_Data", "adminpanel", "archive.xml");
			string filters = Path.Combine(site.Root, "App_Data", "xmail", "filters.in.tab");
			const string Line = "\"*\"\t\"*\"\t\"0.0.0.0/0\"\t\"0.0.0.0/0\"\t\"archiving.tab\"";
			LogIn("12345");
			string html = site.Get(Settings);
			Assert.Contains("type=\"text\" value=\"archive\"", html);
			Assert.DoesNotContain("checked=\"checked\"", html);

			html = site.PostBack(Settings, html, Prefix + "checkBoxEnableArchiving", "on", Prefix + "textBoxPathToArchive", "archive2", Prefix + "saveButton", "Save");
			Assert.Contains("<pathtoarchive>archive2</pathtoarchive>", File.ReadAllText(archiveXml));
			Assert.Contains("\n" + Line, File.ReadAllText(filters));
			Assert.Contains("checked=\"checked\"", site.Get(Settings));

			// off again, and back to the archive the other tests search
			site.PostBack(Settings, html, Prefix + "textBoxPathToArchive", "archive", Prefix + "saveButton", "Save");
			Assert.Contains("<pathtoarchive>archive</pathtoarchive>", File.ReadAllText(archiveXml));
			Assert.Contains("\n#" + Line, File.ReadAllText(filters));
		}

		[Fact]
		public void AFoundMessageDownloadsAsTheArchivedBytes_AndNothingAfter()
		{
			LogIn("12345");
			string file = Search("searchSubject", "Lunch").Single();

			// read to the end of the connection: the bytes after Content-Length count too
			Uri url = new Uri(site.BaseUrl + "WebMailPro/download_message.aspx?id=" + Uri.EscapeDataString("-1----" + file + "-----1-----1-----1"));
			byte[] response;
			using (TcpClient client = new TcpClient(url.Host, url.Port))
			using (NetworkStream stream = client.GetStream())
			using (MemoryStream all = new MemoryStream())
			{
				byte[] request = Encoding.ASCII.GetBytes("GET " + url.PathAndQuery + " HTTP/1.0\r\nCookie: " + site.Cookies.GetCookieHeader(url) + "\r\nConnection: close\r\n\r\n");
				stream.Write(request, 0, request.Length);
				stream.CopyTo(all);
				response = all.ToArray();
			}
			string text = Encoding.ASCII.GetString(response);
			int body = text.IndexOf("\r\n\r\n") + 4;
			Assert.Contains("Content-Disposition: attachment; filename=\"m2.eml\"", text.Substring(0, body));
			Assert.Equal(File.ReadAllBytes(file), response.Skip(body).ToArray());
		}

		[Fact]
		public void AFileOutsideTheArchiveDoesNotDownload()
		{
			LogIn("12345");
			string file = Path.Combine(site.Root, "web.config");
			var response = site.Send(System.Net.Http.HttpMethod.Get, "WebMailPro/download_message.aspx?id=" + Uri.EscapeDataString("-1----" + file + "-----1-----1-----1"));
			Assert.Null(response.Content.Headers.ContentDisposition);
		}
	}
}
