/*
 * Compose modes New, Reply, ReplyAll and Forward, valued 0 through 3.
 */
namespace WebMailPro.classic
{
	public enum MessageAction
	{
		New		= 0,
		Reply	= 1,
		ReplyAll = 2,
		Forward = 3
	}
}
