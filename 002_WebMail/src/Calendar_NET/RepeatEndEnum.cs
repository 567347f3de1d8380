/*
 * Repetition ends: Infinity (0), EndsAfterNIterations (1), EndsByDate (2).
 */
namespace Calendar_NET
{
	public enum RepeatEndEnum
	{
		Infinity				= 0,
		EndsAfterNIterations	= 1,
		EndsByDate				= 2
	}
}
