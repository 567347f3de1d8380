using System;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Smtp;
using MailKit.Search;
using MimeKit;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>The site with a web mail user whose account is the local mail user bob (alice: the POP3 test).</summary>
	public class PdaSite : IDisposable
	{
		public readonly TestSite Site = new TestSite();
		public readonly string Tag = "pda" + Guid.NewGuid().ToString("N").Substring(0, 8);

		public PdaSite()
		{
			TestData.AddUser("bob");
		}

		public static ImapClient Imap(string user = "bob")
		{
			ImapClient imap = new ImapClient();
			imap.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None);
			imap.Authenticate(user, user);
			return imap;
		}

		/// <summary>Removes from the mailboxes what the tests put there.</summary>
		public void Dispose()
		{
			Site.Dispose();
			foreach (string user in new[] { "bob", "alice" })
			using (ImapClient imap = Imap(user))
			{
				foreach (IMailFolder folder in imap.GetFolders(imap.PersonalNamespaces[0]))
				{
					if (folder.Name.StartsWith(Tag)) { folder.Delete(); continue; }
					if ((folder.Attributes & FolderAttributes.NoSelect) != 0) continue;
					folder.Open(FolderAccess.ReadWrite);
					var mine = folder.Search(SearchQuery.SubjectContains(Tag));
					if (mine.Count > 0) { folder.AddFlags(mine, MessageFlags.Deleted, true); folder.Expunge(mine); }
				}
			}
		}
	}

	public class PdaTests : IClassFixture<PdaSite>
	{
		private readonly TestSite site;
		private readonly string tag;

		public PdaTests(PdaSite fixture)
		{
			site = fixture.Site;
			tag = fixture.Tag;
		}

		private string LogIn(string password, bool remember = false, string user = "bob")
		{
			site.NewSession();
			string page = site.Get("PDA/default.aspx");
			string[] fields = { "email", user + "@localhost", "password", password, "login", "Log in", "remember", "on" };
			return site.PostBack("PDA/default.aspx", page, fields.Take(remember ? 8 : 6).ToArray());
		}

		private static void Append(string folderName, string subject, bool seen, byte[] attachment = null, string user = "bob")
		{
			BodyBuilder body = new BodyBuilder { TextBody = "Body of " + subject + "\nsecond line" };
			if (attachment != null) body.Attachments.Add("data.bin", attachment);
			MimeMessage msg = new MimeMessage(new[] { new MailboxAddress("Ann Sender", "ann@localhost") }, new[] { new MailboxAddress("", "bob@localhost") }, subject, body.ToMessageBody());
			using (ImapClient imap = PdaSite.Imap(user))
				imap.GetFolder(folderName).Append(msg, seen ? MessageFlags.Seen : MessageFlags.None);
		}

		/// <summary>The id of the listed message with this subject (the link of the list).</summary>
		private static string MessageId(string list, string subject)
		{
			Match link = Regex.Match(list, "screen=content&amp;id=([^&\"]*)&amp;page=1\"[^>]*>" + subject + "<");
			Assert.True(link.Success, subject + " is not listed");
			return WebUtility.UrlDecode(link.Groups[1].Value);
		}

		[Fact]
		public void LogIn_RefusesAWrongPassword_TheRightOneShowsTheInboxAndIsRemembered()
		{
			Assert.Contains("Wrong e-mail or password.", LogIn("wrong"));
			Assert.Contains("<span id=\"ctl00_lblFolder\">Inbox", LogIn("bob", true));

			Cookie[] autoLogin = site.Cookies.GetCookies(new Uri(site.BaseUrl)).Cast<Cookie>().Where(c => c.Name.StartsWith("awm_autologin_")).ToArray();
			Assert.Equal(2, autoLogin.Length);
			site.NewSession();
			Assert.Contains("Please log in.", site.Get("PDA/pdawebmail.aspx?screen=list"));
			foreach (Cookie cookie in autoLogin) site.Cookies.Add(cookie);
			Assert.Contains("<span id=\"ctl00_lblFolder\">Inbox", site.Get("PDA/pdawebmail.aspx?screen=list"));
		}

		[Fact]
		public void CheckMail_ListsAMessageSentOverSmtp_AndSearchFindsIt()
		{
			string subject = tag + " smtp";
			using (SmtpClient smtp = new SmtpClient())
			{
				smtp.Connect("127.0.0.1", 25, MailKit.Security.SecureSocketOptions.None);
				smtp.Send(new MimeMessage(new[] { new MailboxAddress("", "alice@localhost") }, new[] { new MailboxAddress("", "bob@localhost") }, subject, new TextPart("plain") { Text = "hi" }));
				smtp.Disconnect(true);
			}
			Assert.Single(TestData.WaitForMail("bob", subject, 1));
			LogIn("bob");

			MessageId(site.Get("PDA/pdawebmail.aspx?screen=check_mail"), subject);
			MessageId(site.Get("PDA/pdawebmail.aspx?screen=list&LookFor=" + Uri.EscapeDataString(subject)), subject);
			Assert.DoesNotContain(">" + subject + "<", site.Get("PDA/pdawebmail.aspx?screen=list&LookFor=" + Uri.EscapeDataString(subject + "x")));
		}

		[Fact]
		public async System.Threading.Tasks.Task AMessageOpensWithItsHeadersAndBody_AndItsAttachmentDownloadsByteForByte()
		{
			string subject = tag + " read";
			byte[] data = new byte[3000];
			new Random(8).NextBytes(data);
			Append("INBOX", subject, false, data);
			LogIn("bob");
			string id = MessageId(site.Get("PDA/pdawebmail.aspx?screen=check_mail"), subject);

			string page = site.Get("PDA/pdawebmail.aspx?screen=content&page=1&id=" + Uri.EscapeDataString(id));
			Assert.Contains("<span id=\"ctl00_lblSubject\">" + subject + "</span>", page);
			Assert.Contains("&quot;Ann Sender&quot; &lt;ann@localhost&gt;", page);
			Assert.Matches("<span id=\"ctl00_lblDate\">\\w{3}, \\d\\d \\w{3} \\d{4} \\d\\d:\\d\\d</span>", page);
			Assert.Contains("Body of " + subject + "<br />second line", page);

			string link = WebUtility.HtmlDecode(Regex.Match(page, "href=\"\\.\\./(download-attachment\\.aspx[^\"]*)\">data.bin<").Groups[1].Value);
			var response = site.Send(System.Net.Http.HttpMethod.Get, link);
			Assert.Equal("attachment; filename=\"data.bin\"", response.Content.Headers.ContentDisposition.ToString());
			Assert.Equal(data, await response.Content.ReadAsByteArrayAsync());
		}

		[Fact]
		public void Delete_RemovesTheMessageFromTheListAndFromTheServersInbox()
		{
			string subject = tag + " delete";
			Append("INBOX", subject, true);
			LogIn("bob");
			string id = MessageId(site.Get("PDA/pdawebmail.aspx?screen=check_mail"), subject);

			string confirm = site.Get("PDA/pdawebmail.aspx?screen=delete&id=" + Uri.EscapeDataString(id));
			string list = site.PostBack("PDA/pdawebmail.aspx?screen=delete&id=" + Uri.EscapeDataString(id), confirm, "ctl00$btnDelete", "Delete");
			Assert.Contains("<span id=\"ctl00_lblFolder\">Inbox", list);
			Assert.DoesNotContain(subject, list);
			using (ImapClient imap = PdaSite.Imap())
			{
				imap.Inbox.Open(FolderAccess.ReadOnly);
				Assert.Empty(imap.Inbox.Search(SearchQuery.SubjectContains(subject)));
			}
		}

		[Fact]
		public void TheFoldersScreenListsTheServersFoldersWithUnreadAndAllCounts()
		{
			using (ImapClient imap = PdaSite.Imap())
				imap.GetFolder(imap.PersonalNamespaces[0]).Create(tag + "Box", true);
			Append(tag + "Box", tag + " one", true);
			Append(tag + "Box", tag + " two", false);
			LogIn("bob");
			site.Get("PDA/pdawebmail.aspx?screen=check_mail");

			string folders = site.Get("PDA/pdawebmail.aspx?screen=allfolders");
			Assert.Matches(">Inbox</a> \\(\\d+/\\d+\\)", folders);
			Assert.Contains(">" + tag + "Box</a> (1/2)", folders);
		}

		[Fact]
		public void Pop3_CheckMailKeepsTheMessageOnTheServer_DeleteMovesItToTrashThenOffTheServer()
		{
			string subject = tag + " pop3";
			TestData.AddUser("alice");
			TestData.Sql("UPDATE awm_accounts SET mail_protocol = 0, mail_inc_port = 110, mail_mode = 1 WHERE email = 'alice@localhost'");
			Append("INBOX", subject, false, null, "alice");
			LogIn("alice", false, "alice");
			string id = MessageId(site.Get("PDA/pdawebmail.aspx?screen=check_mail"), subject);
			Assert.Matches(">Inbox</a>.*>Sent Items</a>.*>Drafts</a>.*>Trash</a> \\(0/0\\)", site.Get("PDA/pdawebmail.aspx?screen=allfolders"));

			string delete = "PDA/pdawebmail.aspx?screen=delete&id=" + Uri.EscapeDataString(id);
			Assert.DoesNotContain(">" + subject + "<", site.PostBack(delete, site.Get(delete), "ctl00$btnDelete", "Delete"));
			Assert.Contains("Trash</a> (1/1)", site.Get("PDA/pdawebmail.aspx?screen=allfolders"));
			Assert.Single(TestData.WaitForMail("alice", subject, 1));

			site.PostBack(delete, site.Get(delete), "ctl00$btnDelete", "Delete");
			Assert.Contains("Trash</a> (0/0)", site.Get("PDA/pdawebmail.aspx?screen=allfolders"));
			using (ImapClient imap = PdaSite.Imap("alice"))
			{
				imap.Inbox.Open(FolderAccess.ReadOnly);
				Assert.Empty(imap.Inbox.Search(SearchQuery.SubjectContains(subject)));
			}
		}
	}
}
