/*
 * Two-value option, with None as 0 and Always as 1.
 */
namespace Calendar_NET
{
	public enum AutoAddInvitationEnum
	{
		None					= 0,
		Always					= 1
	}
}
