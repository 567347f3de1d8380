using System;
using System.Text;

namespace WebMail
{
	/// <summary>
	/// Represents calendar exception.
    /// <para>(Represents general exception.)</para>
	/// </summary>
	public class CalendarException : WebMailException
	{
        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarException"/> class.
        /// </summary>
		public CalendarException()
		{
		}

        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
		public CalendarException(string message) :
			base(message)
		{
		}

        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="inner">The inner.</param>
        public CalendarException(string message, Exception inner) :
            base(message, inner)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CalendarException"/> class.
        /// </summary>
        /// <param name="inner">The inner.</param>
		public CalendarException(Exception inner)
            : base(inner != null ? inner.Message : new WebmailResourceManagerCreator().CreateResourceManager().GetString("WebMailException"), inner)
		{
		}
	}
}
