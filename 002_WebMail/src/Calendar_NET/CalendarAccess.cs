/*
 * Integer access-level constants, from FULL_CONTROL (0) to VIEW_BUSY_TIME (3).
 */
namespace Calendar_NET
{	
	public struct CalendarAccess
	{
		public const int FULL_CONTROL			= 0;
		public const int EDIT_EVENTS			= 1;
		public const int VIEW_EVENTS_DETAILS	= 2;
		public const int VIEW_BUSY_TIME			= 3;
	}
}
