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

		private static void Append(string folderName, string subject, bool seen, byte[] attachment = null, string user = "bob", string attachmentName = "data.bin")
		{
			BodyBuilder body = new BodyBuilder { TextBody = "Body of " + subject + "\nsecond line" };
			if (attachment != null) body.Attachments.Add(attachmentName, attachment);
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
		public void AnAttachmentsNameShowsAsText_InTheMessageAndInTheForward()
		{
			string subject = tag + " name";
			Append("INBOX", subject, true, new byte[] { 1 }, "bob", "Q&A <draft>.txt");
			LogIn("bob");
			string id = Uri.EscapeDataString(MessageId(site.Get("PDA/pdawebmail.aspx?screen=check_mail"), subject));

			Assert.Contains(">Q&amp;A &lt;draft&gt;.txt</a>", site.Get("PDA/pdawebmail.aspx?screen=content&page=1&id=" + id));
			Assert.Contains("<span>Q&amp;A &lt;draft&gt;.txt</span>", site.Get("PDA/pdawebmail.aspx?screen=new&action=forward&id=" + id));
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

		/// <summary>Posts the compose screen (its fields as a browser sends them) with the button.</summary>
		private string Compose(string path, string page, string to, string subject, string body, string button = "ctl00$btnSend")
		{
			return site.PostBack(path, page, "ctl00$tbToEmail", to, "ctl00$tbSubject", subject, "ctl00$taMessage", body, button, "x");
		}

		private static int BobUser()
		{
			return Convert.ToInt32(TestData.Scalar("SELECT id_user FROM awm_accounts WHERE email = 'bob@localhost' ORDER BY def_acct DESC, id_acct LIMIT 1"));
		}

		private static long AddEvent(long calendar, DateTime from, string name, int repeats = 0)
		{
			return TestData.Sql(@"INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name, event_text, event_repeats)
				VALUES (@c, @f, @t, @n, 'Agenda', @r)", "@c", calendar, "@f", from, "@t", from.AddHours(1), "@n", name, "@r", repeats);
		}

		private static int Count(string folder, string subject)
		{
			using (ImapClient imap = PdaSite.Imap())
			{
				IMailFolder f = imap.GetFolder(folder);
				f.Open(FolderAccess.ReadOnly);
				return f.Search(SearchQuery.SubjectContains(subject)).Count;
			}
		}

		[Fact]
		public void Compose_RefusesAnEmptyField_SendsToTheOtherUser_AndKeepsACopyInSent()
		{
			string subject = tag + " compose";
			LogIn("bob");
			site.Get("PDA/pdawebmail.aspx?screen=check_mail");
			string path = "PDA/pdawebmail.aspx?screen=new";
			string page = site.Get(path);
			foreach (string[] f in new[] { new[] { "", subject, "Hi" }, new[] { "alice@localhost", "", "Hi" }, new[] { "alice@localhost", subject, "" } })
				Assert.Contains("The message could not be sent", Compose(path, page, f[0], f[1], f[2]));

			Assert.Contains("<span id=\"ctl00_lblFolder\">Inbox", Compose(path, page, "alice@localhost", subject, "Hello alice"));
			Assert.Equal("Hello alice", Assert.Single(TestData.WaitForMail("alice", subject, 1)).TextBody.Trim());
			Assert.Equal(1, Count("Sent", subject));
		}

		[Fact]
		public async System.Threading.Tasks.Task Reply_PrefillsTheSenderAndRe_Forward_CarriesTheBodyAndTheAttachment()
		{
			string subject = tag + " fwd";
			byte[] data = new byte[2000];
			new Random(9).NextBytes(data);
			Append("INBOX", subject, true, data);
			LogIn("bob");
			string id = Uri.EscapeDataString(MessageId(site.Get("PDA/pdawebmail.aspx?screen=check_mail"), subject));

			string reply = site.Get("PDA/pdawebmail.aspx?screen=new&action=reply&id=" + id);
			Assert.Contains("ann@localhost", Regex.Match(reply, "name=\"ctl00\\$tbToEmail\"[^>]*").Value);
			Assert.Contains("value=\"Re: " + subject + "\"", reply);

			string path = "PDA/pdawebmail.aspx?screen=new&action=forward&id=" + id;
			string forward = site.Get(path);
			string body = WebUtility.HtmlDecode(Regex.Match(forward, "<textarea[^>]*>([^<]*)</textarea>").Groups[1].Value);
			Assert.Contains("> Body of " + subject + "\n> second line", body);
			Compose(path, forward, "alice@localhost", "Fwd: " + subject, body);
			MimeMessage got = Assert.Single(TestData.WaitForMail("alice", subject, 1));
			Assert.Contains("> Body of " + subject, got.TextBody);
			MimePart attachment = (MimePart)Assert.Single(got.Attachments);
			Assert.Equal("data.bin", attachment.FileName);
			System.IO.MemoryStream bytes = new System.IO.MemoryStream();
			await attachment.Content.DecodeToAsync(bytes);
			Assert.Equal(data, bytes.ToArray());
		}

		[Fact]
		public void ASavedDraft_IsListedInDrafts_AndSendsFromThereLeavingDrafts()
		{
			string subject = tag + " draft";
			LogIn("bob");
			site.Get("PDA/pdawebmail.aspx?screen=check_mail");
			Compose("PDA/pdawebmail.aspx?screen=new", site.Get("PDA/pdawebmail.aspx?screen=new"), "alice@localhost", subject, "Draft text", "ctl00$btnSave");
			Assert.Equal(1, Count("Drafts", subject));

			string drafts = "PDA/" + WebUtility.HtmlDecode(Regex.Match(site.Get("PDA/pdawebmail.aspx?screen=allfolders"), "href=\"([^\"]*)\">Drafts<").Groups[1].Value);
			Match link = Regex.Match(site.Get(drafts), "href=\"(pdawebmail\\.aspx\\?screen=new&amp;action=send_from_drafts[^\"]*)\"[^>]*>" + subject + "<");
			Assert.True(link.Success, "the draft is not listed");
			string path = "PDA/" + WebUtility.HtmlDecode(link.Groups[1].Value);
			string edit = site.Get(path);
			Assert.Contains("value=\"alice@localhost\"", edit);
			Assert.Contains(">Draft text</textarea>", edit);

			Compose(path, edit, "alice@localhost", subject, "Draft text, sent");
			Assert.Equal("Draft text, sent", Assert.Single(TestData.WaitForMail("alice", subject, 1)).TextBody.Trim());
			Assert.DoesNotContain(subject, site.Get(drafts));
			Assert.Equal(0, Count("Drafts", subject));
		}

		[Fact]
		public void AContactOrAGroupOfTheContactsScreen_PrefillsTo()
		{
			int user = BobUser();
			long carol = TestData.Sql("INSERT INTO awm_addr_book (id_user, fullname, h_email) VALUES (@u, 'Carol Contact', 'carol@localhost')", "@u", user);
			long dave = TestData.Sql("INSERT INTO awm_addr_book (id_user, fullname, h_email) VALUES (@u, 'Dave Contact', 'dave@localhost')", "@u", user);
			long group = TestData.Sql("INSERT INTO awm_addr_groups (id_user, group_nm) VALUES (@u, @n)", "@u", user, "@n", tag + "Group");
			TestData.Sql("INSERT INTO awm_addr_groups_contacts (id_group, id_addr) VALUES (@g, @c), (@g, @d)", "@g", group, "@c", carol, "@d", dave);
			LogIn("bob");

			string contacts = site.Get("PDA/pdawebmail.aspx?screen=contacts");
			foreach (string[] item in new[] { new[] { "Carol Contact", "carol@localhost" }, new[] { tag + "Group", "carol@localhost; dave@localhost" } })
			{
				Match link = Regex.Match(contacts, "href=\"(pdawebmail\\.aspx\\?screen=new&amp;[a-z]+_id=\\d+)\">" + item[0] + "<");
				Assert.True(link.Success, item[0] + " is not listed");
				Assert.Contains("value=\"" + item[1] + "\"", site.Get("PDA/" + WebUtility.HtmlDecode(link.Groups[1].Value)));
			}
		}

		[Fact]
		public void Settings_The24HourClockAndAnInactiveCalendarStickAfterAReload()
		{
			int user = BobUser();
			LogIn("bob");
			string path = "PDA/pdawebmail.aspx?screen=settings";
			site.Get(path);
			long kept = Convert.ToInt64(TestData.Scalar("SELECT MIN(calendar_id) FROM acal_calendars WHERE user_id = @u", "@u", user));
			long work = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (@u, @n)", "@u", user, "@n", tag + "Work");
			AddEvent(kept, new DateTime(2031, 3, 3, 14, 0, 0), tag + " kept");
			AddEvent(work, new DateTime(2031, 3, 3, 16, 0, 0), tag + " work");
			string page = site.Get(path);
			Assert.Contains("name=\"ctl00$cbx_for_cal_id_" + work + "\" checked", page);
			site.PostBack(path, page, "ctl00$btnSave", "Save", "ctl00$cbx_time_format", "on", "ctl00$cbx_for_cal_id_" + kept, "on");

			LogIn("bob");
			page = site.Get(path);
			Assert.Matches("name=\"ctl00\\$cbx_time_format\"[^>]*checked", page);
			Assert.Contains("name=\"ctl00$cbx_for_cal_id_" + kept + "\" checked", page);
			Assert.Contains("name=\"ctl00$cbx_for_cal_id_" + work + "\" />", page);
			string day = site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20310303");
			Assert.Matches("14:00 - 15:00</span> <a [^>]*>" + tag + " kept<", day);
			Assert.DoesNotContain(tag + " work", day);
		}

		[Fact]
		public void TheDayScreenListsTheDaysEvents_WeeklyOnEachMatchingDay_AndTheEventScreenLinksToItsNeighbours()
		{
			LogIn("bob");
			site.Get("PDA/pdawebmail.aspx?screen=calendar");
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (@u, @n)", "@u", BobUser(), "@n", tag + "Cal");
			long once = AddEvent(calendar, new DateTime(2032, 6, 7, 13, 0, 0), tag + " once");
			long weekly = AddEvent(calendar, new DateTime(2032, 5, 3, 8, 0, 0), tag + " weekly", 1);
			TestData.Sql("INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, mon) VALUES (@e, 1, 1, 1)", "@e", weekly);

			string day = site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20320607");
			string weeklyLink = "pdawebmail.aspx?screen=event&amp;event_id=" + weekly + "&amp;occurence=6&amp;from=20320607";
			string onceLink = "pdawebmail.aspx?screen=event&amp;event_id=" + once + "&amp;occurence=0&amp;from=20320607";
			Assert.Matches(Regex.Escape(weeklyLink) + "\"[^>]*>" + tag + " weekly<.*" + Regex.Escape(onceLink) + "\"[^>]*>" + tag + " once<", day);
			string nextWeek = site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20320614");
			Assert.Contains("occurence=7&amp;from=20320614\" style=\"color:#ef9554;\">" + tag + " weekly<", nextWeek);
			Assert.DoesNotContain(tag + " once", nextWeek);
			Assert.Contains("No events on this day.", site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20320608"));

			string view = site.Get("PDA/" + WebUtility.HtmlDecode(weeklyLink));
			Assert.Contains(">" + tag + " weekly</span>", view);
			Assert.Contains("<div id=\"ctl00_divMessage\">Agenda</div>", view);
			Assert.Contains("id=\"ctl00_hlkNextEvent\" href=\"" + onceLink + "\"", view);
			Assert.DoesNotContain("ctl00_hlkPrevEvent", view);
			Assert.Contains("id=\"ctl00_hlkPrevEvent\" href=\"" + weeklyLink + "\"", site.Get("PDA/" + WebUtility.HtmlDecode(onceLink)));
		}

		[Fact]
		public void AnOccurrenceMovedToTheNextDayShowsOnlyThere()
		{
			LogIn("bob");
			site.Get("PDA/pdawebmail.aspx?screen=calendar");
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (@u, @n)", "@u", BobUser(), "@n", tag + "Moves");
			long weekly = AddEvent(calendar, new DateTime(2033, 5, 2, 8, 0, 0), tag + " series", 1);
			TestData.Sql("INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, mon) VALUES (@e, 1, 1, 1)", "@e", weekly);
			TestData.Sql(@"INSERT INTO acal_exclusions (id_event, id_calendar, id_repeat, event_timefrom, event_timetill, event_name)
				VALUES (@e, @c, 3, @f, @t, @n)", "@e", weekly, "@c", calendar, "@f", new DateTime(2033, 5, 24, 9, 0, 0), "@t", new DateTime(2033, 5, 24, 10, 0, 0), "@n", tag + " moved");

			Assert.DoesNotContain(tag, site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20330523"));
			Assert.DoesNotContain(tag, site.Get("PDA/pdawebmail.aspx?screen=event&event_id=" + weekly + "&occurence=4&from=20330523"));
			Assert.Contains(tag + " moved<", site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20330524"));
			Assert.Contains(tag + " series<", site.Get("PDA/pdawebmail.aspx?screen=calendar&from=20330530"));
		}
	}
}
