// Stand-in for the outside mail component (see MailBee.csproj): the exception its callers catch.
using System;

namespace MailBee
{
	public class MailBeeException : Exception
	{
		public MailBeeException(string message, Exception inner) : base(message, inner) { }
	}
}
