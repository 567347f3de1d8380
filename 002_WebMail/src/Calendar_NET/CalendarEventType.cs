/*
 * Event kinds: SimpleEvent (0), Repeatable (1) and Exclusion (2).
 */
namespace Calendar_NET
{
	public enum CalendarEventType
	{
		SimpleEvent				= 0,
		Repeatable				= 1,
		Exclusion				= 2
	}
}
