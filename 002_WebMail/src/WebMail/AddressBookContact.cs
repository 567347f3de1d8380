using System.Data;

namespace WebMail
{
	/// <summary>
	/// A contact of a user's address book (a row of awm_addr_book).
	/// </summary>
	public class AddressBookContact
	{
		/// <summary>The contact's (home) e-mail address.</summary>
		public string HEmail { get; set; } = string.Empty;

		internal static AddressBookContact Parse(DataRow row)
		{
			AddressBookContact contact = new AddressBookContact();
			contact.HEmail = row["h_email"].ToString();
			return contact;
		}
	}

	/// <summary>
	/// A group of a user's address book (awm_addr_groups) with its contacts (awm_addr_groups_contacts).
	/// </summary>
	public class AddressBookGroup
	{
		public AddressBookContact[] Contacts { get; set; } = new AddressBookContact[0];
	}

	/// <summary>
	/// One line of an address book list: a group (fullname: its name, email empty) or a contact.
	/// </summary>
	public class AddressBookGroupContact
	{
		public string id;
		public bool isGroup;
		public string fullname;
		public string email;
	}
}
