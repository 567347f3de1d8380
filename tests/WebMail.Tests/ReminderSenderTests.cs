using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace WebMail.Tests
{
	public class ReminderSenderTests
	{
		private static string Run(params string[] args)
		{
			string exe = Path.Combine(TestData.RepoRoot, "001_ReminderSender", "bin", "ReminderSender.exe");
			ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args))
			{ UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
			using (Process process = Process.Start(start))
			{
				string output = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
				process.WaitForExit();
				return output;
			}
		}

		[Fact]
		public void SendsDueReminders_OneTimeOnlyOnce()
		{
			string tag = Guid.NewGuid().ToString("N").Substring(0, 8);
			int user = TestData.AddUser("alice").Item1;
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name, calendar_color) VALUES (@u, 'Work', 2)", "@u", user);
			DateTime start = DateTime.UtcNow.AddSeconds(120);
			start = start.AddTicks(-(start.Ticks % TimeSpan.TicksPerSecond));
			long once = TestData.Sql("INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name, event_repeats) VALUES (@c, @f, @f, @n, 0)",
				"@c", calendar, "@f", start, "@n", "Once" + tag);
			long weekly = TestData.Sql("INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name, event_repeats) VALUES (@c, @f, @f, @n, 1)",
				"@c", calendar, "@f", start.AddDays(-14), "@n", "Weekly" + tag);
			string day = new[] { "sun", "mon", "tue", "wed", "thu", "fri", "sat" }[(int)start.DayOfWeek];
			TestData.Sql("INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, " + day + ") VALUES (@e, 1, 1, 1)", "@e", weekly);
			TestData.Sql("INSERT INTO acal_reminders (id_event, id_user, remind_offset) VALUES (@a, @u, 60), (@b, @u, 60)", "@a", once, "@b", weekly, "@u", user);
			TestData.Sql("DELETE FROM acal_cron_runs");

			Run("120", "\"" + TestData.DataFolder + "\"");

			var mail = TestData.WaitForMail("alice", tag, 2);
			Assert.Equal(2, mail.Count);
			string when = string.Format("{0}, {1} {2:MMM HH:mm}", start.DayOfWeek, start.Day, start);
			foreach (var message in mail)
			{
				Assert.Contains(when, message.Subject);
				Assert.Contains(when, message.TextBody);
			}
			Assert.Equal(1, Convert.ToInt32(TestData.Scalar("SELECT sent FROM acal_reminders WHERE id_event = @e", "@e", once)));

			Run("120", "\"" + TestData.DataFolder + "\"");
			Assert.Equal(2, TestData.WaitForMail("alice", tag, 3).Count);
		}

		[Fact]
		public void WeeklyRemindersKeepTheEventsWeekdays_TheUsersZone_AndTheirExclusions()
		{
			string tag = Guid.NewGuid().ToString("N").Substring(0, 8);
			int user = TestData.AddUser("alice").Item1;
			TestData.Sql("INSERT INTO acal_users_data (user_id, timezone) VALUES (@u, 9)", "@u", user); // (GMT-03:30) Newfoundland
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name, calendar_color) VALUES (@u, 'Home', 3)", "@u", user);
			DateTime start = DateTime.UtcNow.AddSeconds(120);
			start = start.AddTicks(-(start.Ticks % TimeSpan.TicksPerSecond));
			Func<string, DateTime, int, long> weekly = (name, from, offset) =>
			{
				long id = TestData.Sql("INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name, event_repeats) VALUES (@c, @f, @f, @n, 1)",
					"@c", calendar, "@f", from, "@n", name + tag);
				string day = new[] { "sun", "mon", "tue", "wed", "thu", "fri", "sat" }[(int)from.DayOfWeek];
				TestData.Sql("INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, " + day + ") VALUES (@e, 1, 1, 1)", "@e", id);
				TestData.Sql("INSERT INTO acal_reminders (id_event, id_user, remind_offset) VALUES (@e, @u, @o)", "@e", id, "@u", user, "@o", offset);
				return id;
			};
			Action<long, DateTime, string, int> exclude = (id, from, name, deleted) => TestData.Sql(@"INSERT INTO acal_exclusions (id_event, id_calendar,
				id_repeat, event_timefrom, event_timetill, event_name, is_deleted) VALUES (@e, @c, 2, @f, @f, @n, @d)", "@e", id, "@c", calendar, "@f", from, "@n", name + tag, "@d", deleted);
			weekly("Eve", start.AddDays(-13), 86400);                              // reminded a day before, on another weekday
			exclude(weekly("Moved", start.AddDays(-14), 60), start.AddDays(1), "Moved", 0); // due now, moved away
			exclude(weekly("Series", start.AddDays(-15), 60), start, "Into", 0);    // yesterday's, moved to now
			exclude(weekly("Deleted", start.AddDays(-14), 60), start, "Deleted", 1);
			TestData.Sql("DELETE FROM acal_cron_runs");

			Run("120", "\"" + TestData.DataFolder + "\"");

			Func<DateTime, string> local = d => string.Format("{0}, {1} {2:MMM HH:mm}", d.AddMinutes(-210).DayOfWeek, d.AddMinutes(-210).Day, d.AddMinutes(-210));
			var subjects = TestData.WaitForMail("alice", tag, 3).Select(m => m.Subject).ToList();
			Assert.Equal(2, subjects.Count);
			Assert.Contains(subjects, s => s.Contains("Eve" + tag) && s.Contains(local(start.AddDays(1))));
			Assert.Contains(subjects, s => s.Contains("Into" + tag) && s.Contains(local(start)));
		}

		[Fact]
		public void MonthlyAndYearlyRemindersFallOnTheirDays()
		{
			string tag = Guid.NewGuid().ToString("N").Substring(0, 8);
			int user = TestData.AddUser("alice").Item1;
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name, calendar_color) VALUES (@u, 'Dates', 4)", "@u", user);
			Action<string, DateTime, string, int> repeating = (name, from, rule, offset) =>
			{
				long id = TestData.Sql("INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name, event_repeats) VALUES (@c, @f, @f, @n, 1)",
					"@c", calendar, "@f", from, "@n", name + tag);
				TestData.Sql("INSERT INTO acal_eventrepeats (id_event, repeat_period, repeat_order, week_number, tue, wed) VALUES (@e, " + rule + ")", "@e", id);
				TestData.Sql("INSERT INTO acal_reminders (id_event, id_user, remind_offset) VALUES (@e, @u, @o)", "@e", id, "@u", user, "@o", offset);
			};
			repeating("Monthly", new DateTime(2024, 1, 15, 12, 0, 0), "2, 1, NULL, 0, 0", 60);
			repeating("LastWed", new DateTime(2024, 1, 31, 12, 0, 0), "2, 1, 4, 0, 1", 60);
			repeating("YearlySecondTue", new DateTime(2023, 3, 14, 12, 0, 0), "3, 1, 1, 1, 0", 60);
			repeating("SecondTueDayBefore", new DateTime(2024, 1, 9, 12, 0, 0), "2, 1, 1, 1, 0", 86400);
			repeating("FirstDayBefore", new DateTime(2024, 1, 1, 12, 0, 0), "2, 1, NULL, 0, 0", 86400);
			TestData.Sql("DELETE FROM acal_cron_runs");
			TestData.Sql("INSERT INTO acal_cron_runs (run_date, run_date_log) VALUES (@d, @d)", "@d", new DateTime(2024, 2, 1)); // last run on 1 Feb 2024

			Run("120", "\"" + TestData.DataFolder + "\"");

			var subjects = TestData.WaitForMail("alice", tag, 5).Select(m => m.Subject).ToList();
			Assert.Contains(subjects, s => s.Contains("Monthly" + tag) && s.EndsWith("Thursday, 15 Feb 12:00"));
			Assert.Contains(subjects, s => s.Contains("LastWed" + tag) && s.EndsWith("Wednesday, 28 Feb 12:00"));
			Assert.Contains(subjects, s => s.Contains("YearlySecondTue" + tag) && s.EndsWith("Tuesday, 12 Mar 12:00"));
			Assert.Contains(subjects, s => s.Contains("SecondTueDayBefore" + tag) && s.EndsWith("Tuesday, 13 Feb 12:00"));
			Assert.Contains(subjects, s => s.Contains("FirstDayBefore" + tag) && s.EndsWith("Friday, 1 Mar 12:00"));
		}

		[Fact]
		public void WithoutArgumentsPrintsUsage()
		{
			Assert.Contains("You should execute ReminderSender with run interval", Run());
		}
	}
}
