using System;
using System.Collections.Generic;
using LitJson;
using Xunit;

namespace WebMail.Tests
{
	public class CalendarPagesTests
	{
		private static long AddEvent(long calendar, DateTime from, string name, int repeats = 0)
		{
			return TestData.Sql(@"INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name, event_text, event_owner_email, event_repeats)
				VALUES (@c, @f, @t, @n, 'Agenda', 'alice@localhost', @r)", "@c", calendar, "@f", from, "@t", from.AddHours(1), "@n", name, "@r", repeats);
		}

		[Fact]
		public void InvitationPage_ShowsEventAndSavesAnswer()
		{
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (1, 'Team')");
			long ev = AddEvent(calendar, new DateTime(2025, 3, 5, 10, 0, 0), "Planning");
			long bob = TestData.Sql("INSERT INTO acal_appointments (id_event, email, hash) VALUES (@e, 'bob@localhost', 'b0b')", "@e", ev);
			TestData.Sql("INSERT INTO acal_appointments (id_event, email, status, hash) VALUES (@e, 'carol@localhost', 1, 'ca7')", "@e", ev);
			string url = "calendar/event.aspx?appointmentId=" + bob + "&hash=b0b";
			using (TestSite site = new TestSite())
			{
				string page = site.Get(url);
				foreach (string text in new[] { "Planning", "Wed, 05 Mar 2025, 10:00", "Team", "alice@localhost", "bob@localhost", "carol@localhost", "haven't responded" })
					Assert.Contains(text, page);

				Assert.Contains("<div id=\"currentRespond\">No</div>", site.Get(url + "&status=2"));
				Assert.Equal(2, Convert.ToInt32(TestData.Scalar("SELECT status FROM acal_appointments WHERE id_appointment = @a", "@a", bob)));

				page = site.Get("calendar/event.aspx?appointmentId=" + bob + "&hash=wrong&status=1");
				Assert.Contains("ACCESS DENIED", page);
				Assert.DoesNotContain("Planning", page);
				Assert.Equal(2, Convert.ToInt32(TestData.Scalar("SELECT status FROM acal_appointments WHERE id_appointment = @a", "@a", bob)));
			}
		}

		[Fact]
		public void PublishedCalendar_AMonthlyNthWeekdayStopsAtItsEndDate()
		{
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (1, 'Until')");
			long monthly = AddEvent(calendar, new DateTime(2025, 1, 20, 10, 0, 0), "Third Monday", 1);
			TestData.Sql(@"INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, week_number, repeat_end, repeat_until, mon)
				VALUES (@e, 2, 1, 2, 2, @u, 1)", "@e", monthly, "@u", new DateTime(2025, 3, 10));
			TestData.Sql("INSERT INTO acal_publications (id_user, id_calendar, str_md5) VALUES (1, @c, 'pub2')", "@c", calendar);
			using (TestSite site = new TestSite())
			{
				site.Get("calendar/published_calendar.aspx?calendar=pub2");
				JsonData events = JsonMapper.ToObject(site.Get("calendar/published_processing.aspx?action=get_events&from=2025-02-01&till=2025-05-01"))[monthly.ToString()];
				Assert.Equal(1, events.Count);
				Assert.Equal("2025-02-17 10:00:00", (string)events[0]["timeFrom"]);
			}
		}

		[Fact]
		public void PublishedCalendar_AnswersEventsInRange()
		{
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (1, 'Public')");
			long once = AddEvent(calendar, new DateTime(2025, 3, 12, 10, 0, 0), "Once");
			AddEvent(calendar, new DateTime(2025, 4, 2, 10, 0, 0), "Later");
			long weekly = AddEvent(calendar, new DateTime(2025, 1, 6, 9, 0, 0), "Weekly", 1);
			TestData.Sql("INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, mon) VALUES (@e, 1, 1, 1)", "@e", weekly);
			TestData.Sql("INSERT INTO acal_publications (id_user, id_calendar, str_md5) VALUES (1, @c, 'pub1')", "@c", calendar);
			using (TestSite site = new TestSite())
			{
				Assert.Contains("\"error\"", site.Get("calendar/published_processing.aspx?action=get_events&from=2025-03-01&till=2025-04-01"));

				site.Get("calendar/published_calendar.aspx?calendar=pub1");
				JsonData events = JsonMapper.ToObject(site.Get("calendar/published_processing.aspx?action=get_events&from=2025-03-01&till=2025-04-01"));
				Assert.Equal(2, events.Count);
				Assert.Equal("2025-03-12 10:00:00", (string)events[once.ToString()]["0"]["timeFrom"]);
				List<string> mondays = new List<string>();
				for (int i = 0; i < events[weekly.ToString()].Count; i++) mondays.Add((string)events[weekly.ToString()][i]["timeFrom"]);
				Assert.Equal(new[] { "2025-03-03 09:00:00", "2025-03-10 09:00:00", "2025-03-17 09:00:00", "2025-03-24 09:00:00", "2025-03-31 09:00:00" }, mondays);

				Assert.Equal("[]", site.Get("calendar/published_processing.aspx?action=unknown").Trim());

				site.Get("calendar/published_calendar.aspx?calendar=nope");
				Assert.Contains("Can't load publicated calendar", site.Get("calendar/published_processing.aspx?action=get_calendar"));
			}
		}
	}
}
