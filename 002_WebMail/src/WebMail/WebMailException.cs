using System;

namespace WebMail
{
	public class WebMailException : Exception
	{
		public WebMailException() { }
		public WebMailException(string message) : base(message) { }
		public WebMailException(string message, Exception inner) : base(message, inner) { }
		public WebMailException(Exception inner) : base(inner.Message, inner) { }
	}

	public class WebMailDatabaseException : WebMailException
	{
		public WebMailDatabaseException() { }
		public WebMailDatabaseException(string message) : base(message) { }
		public WebMailDatabaseException(string message, Exception inner) : base(message, inner) { }
	}

	/// <summary>An error of the mail server's own storage (the archive).</summary>
	public class WebMailWMServerException : WebMailException
	{
		public WebMailWMServerException(string message) : base(message) { }
	}
}
