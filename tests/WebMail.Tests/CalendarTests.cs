using System;
using System.Linq;
using Calendar_NET;
using Xunit;

namespace WebMail.Tests
{
	/// <summary>The calendar classes called as the program calls them, on the test database.</summary>
	public class CalendarTests
	{
		public CalendarTests()
		{
			Settings.DataFolder = TestData.DataFolder;
		}

		[Fact]
		public void DeletingAnExternalAttendeesAppointment_KeepsTheOtherAttendees()
		{
			long calendar = TestData.Sql("INSERT INTO acal_calendars (user_id, calendar_name) VALUES (1, 'Attendees')");
			long ev = TestData.Sql("INSERT INTO acal_events (calendar_id, event_timefrom, event_timetill, event_name) VALUES (@c, @f, @f, 'Review')",
				"@c", calendar, "@f", new DateTime(2025, 3, 5, 10, 0, 0));
			long ann = TestData.Sql("INSERT INTO acal_appointments (id_event, email, hash) VALUES (@e, 'ann@example.com', 'a1')", "@e", ev);
			TestData.Sql("INSERT INTO acal_appointments (id_event, email, hash) VALUES (@e, 'ben@example.com', 'b1')", "@e", ev);

			Appointment.Load((int)ann, "a1").Delete();
			Assert.Equal(new[] { "ben@example.com" }, Appointment.LoadAllForEvent((int)ev, -1).Select(a => a.Email));
		}
	}
}
