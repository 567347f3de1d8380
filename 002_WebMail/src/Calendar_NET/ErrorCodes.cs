namespace Calendar_NET
{
	/// <summary>The faults the invitation page (event.aspx) tells apart; 0 is no fault.</summary>
	public enum ErrorCodes
	{
		IncorrectUrl					= 1,
		ErrorGettingAppointment			= 2,
		ErrorUpdateAppointment			= 3,
		ErrorGettingAllAppointments		= 4
	}
}
