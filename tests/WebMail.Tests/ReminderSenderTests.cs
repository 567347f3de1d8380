using System;
using System.Diagnostics;
using System.IO;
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
		public void WithoutArgumentsPrintsUsage()
		{
			Assert.Contains("You should execute ReminderSender with run interval", Run());
		}
	}
}
