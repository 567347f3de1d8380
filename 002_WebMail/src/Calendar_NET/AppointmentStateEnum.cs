/*
 * Four appointment states, None through Refuse, valued 0 to 3.
 */
namespace Calendar_NET
{	
	public enum AppointmentStateEnum
	{
		None					= 0,
		Create					= 1,
		Update					= 2,
		Refuse					= 3
	}
}
