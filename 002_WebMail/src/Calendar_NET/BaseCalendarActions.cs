/*
 * Keeps the WebMail account given to its constructor in a private field; its single action method
 * takes a query string and two lists of appointment ids and returns null.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web.UI.WebControls;

namespace Calendar_NET
{
	public class BaseCalendarActions
	{
		private WebMail.Account _acct;

		#region Constructors

		public BaseCalendarActions(WebMail.Account acct)
		{
			_acct = acct;
		}

		#endregion

		#region Action methods

		public string UpdateEventHashAction(NameValueCollection queryString, List<string> appointments_save_ids, List<string> appointments_delete_ids)
		{
			return null;
		}

		#endregion
	}
}
