using System;
using System.Text;

namespace WebMail
{
	/// <summary>
	/// Represents database exception.
	/// </summary>
	public class CalendarDatabaseException : WebMailDatabaseException
	{
        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarDatabaseException"/> class.
        /// </summary>
		public CalendarDatabaseException()
		{
		}

        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarDatabaseException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
		public CalendarDatabaseException(string message) :
			base(message)
		{
		}

        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarDatabaseException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="inner">The inner.</param>
        public CalendarDatabaseException(string message, Exception inner) :
            base(message, inner)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarDatabaseException"/> class.
        /// </summary>
        /// <param name="inner">The inner.</param>
		public CalendarDatabaseException(Exception inner)
            : base(inner != null ? inner.Message : new WebmailResourceManagerCreator().CreateResourceManager().GetString("WebMailException"), inner)
		{
		}
	}
}
