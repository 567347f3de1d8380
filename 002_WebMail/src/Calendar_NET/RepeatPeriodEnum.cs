/*
 * Daily to Yearly, 0 to 3, the same as CalendarEventRepeatPeriod.
 */
namespace Calendar_NET
{	
	public enum RepeatPeriodEnum
	{
		Daily					= 0,
		Weekly					= 1,
		Monthly					= 2,
		Yearly					= 3
	}
}
