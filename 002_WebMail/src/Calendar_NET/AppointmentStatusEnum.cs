/*
 * Appointment answers None, Yes, No and Maybe, numbered 0 to 3.
 */
namespace Calendar_NET
{
	public enum AppointmentStatusEnum
	{
		None					= 0,
		Yes						= 1,
		No						= 2,
		Maybe					= 3
	}
}
