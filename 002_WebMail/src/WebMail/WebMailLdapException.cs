/*
 * Adds no state; each constructor just forwards its message and cause to WebMailException.
 */
using System;

namespace WebMail
{
	public class WebMailLdapException : WebMailException
	{
		public WebMailLdapException()
		{
		}

		public WebMailLdapException(string message) : base(message)
		{
		}

		public WebMailLdapException(string message, Exception inner) : base(message, inner)
		{
		}

		/// <summary>
		/// A null cause makes the message the "WebMailException" resource string, read through a
		/// newly created resource manager.
		/// </summary>
		public WebMailLdapException(Exception inner)
			: base((inner != null ? inner.Message : new WebmailResourceManagerCreator().CreateResourceManager().GetString("WebMailException")), inner)
		{
		}
	}
}
