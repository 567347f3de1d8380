/*
 * Maps an address book group to and from a directory-server entry. Each mapped property setter
 * stores the value and also queues it twice, once as an attribute for creating an entry and once
 * as a modification for an existing one, because which of the two will be sent is only known when
 * the caller asks for one list. GetLdapAttributesForCreate and GetLdapAttributesForModify each
 * return their own list and then clear both. Init fills the fields from a search result, keeps
 * every raw attribute for later lookup, and gathers member contacts either from the group's own
 * member attribute or through the storage. Configured extra attributes start with their default
 * values in the constructor and are overwritten by Init or SetOtherAttributeValue.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices.Protocols;
using System.Globalization;

namespace WebMail
{
	/// <summary>
	/// LDAP address book group.
	/// </summary>
	public class AddressBookLdapGroup : AddressBookGroup
	{
		/// <summary>
		/// LDAP address book settings.
		/// </summary>
		protected AddressBookLdapSettings _settings = null;

		/// <summary>
		/// List of LDAP attributes, that are going to be created.
		/// </summary>
		protected List<DirectoryAttribute> _createAttributes = new List<DirectoryAttribute>();

		/// <summary>
		/// List of LDAP attribute modifications, that are going to be modified.
		/// </summary>
		protected List<DirectoryAttributeModification> _modificationsAttribute = new List<DirectoryAttributeModification>();

		/// <summary>
		/// Distinguished name of the object in LDAP storage.
		/// </summary>
		protected string _distinguishedName = string.Empty;

		/// <summary>
		/// List of LDAP attributes.
		/// </summary>
		protected List<DirectoryAttribute> _ldapAttributes = new List<DirectoryAttribute>();

		/// <summary>
		/// Dictionary of Ldap attributes.
		/// </summary>
		protected Dictionary<string, string> _otherLdapAttributes = new Dictionary<string, string>();

		/// <summary>
		/// Initializes a new instance of the <see cref="AddressBookLdapGroup"/> class.
		/// </summary>
		/// <param name="settings">Settings.</param>
		public AddressBookLdapGroup(AddressBookLdapSettings settings)
		{
			// settings must be non-null, since the loop below reads _settings.Group at once; every
			// configured extra attribute is seeded with its default value so that it always has an
			// entry in the dictionary.
			_settings = settings;

			foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct additionalAttribute in _settings.Group.OtherProperties)
			{
				// Dictionary.Add throws on a key that already exists, so when two configured extra
				// properties share a Name, the first default is kept instead of the constructor
				// failing.
				if (!_otherLdapAttributes.ContainsKey(additionalAttribute.Name))
					_otherLdapAttributes.Add(additionalAttribute.Name, additionalAttribute.DefaultValue);
			}
		}

		#region -- AddressBookGroup Members --

		/// <summary>
		/// Gets or sets the ID group.
		/// </summary>
		/// <value>The ID group.</value>
		public override int IDGroup
		{
			get { return _id_group; }
			set
			{
				// Setter pattern used by every mapped property: store the field, then queue the
				// same text for both create and modify; the helper decides how the property name
				// maps to an attribute name in the group settings.
				_id_group = value;

				// value must be non-null for the string properties below: ToString is called on
				// it, so null throws a NullReferenceException after the field has already been
				// assigned.
				AddDirectoryAttributeCreate("IDGroup", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("IDGroup", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the I duser.
		/// </summary>
		/// <value>The I duser.</value>
		public override int IDUser
		{
			get { return _id_user; }
			set
			{
				_id_user = value;

				AddDirectoryAttributeCreate("IDUser", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("IDUser", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the name of the group.
		/// </summary>
		/// <value>The name of the group.</value>
		public override string GroupName
		{
			get { return _group_nm; }
			set
			{
				_group_nm = value;

				AddDirectoryAttributeCreate("GroupName", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("GroupName", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets contacts for this group.
		/// </summary>
		/// <value>The contacts.</value>
		public override AddressBookContact[] Contacts
		{
			// Contacts are not queued as attributes, so changing membership here never shows up in
			// the create or modify lists.
			get { return _contacts; }
			set { _contacts = value; }
		}

		/// <summary>
		/// Gets or sets contacts for this group, that are going to be added.
		/// </summary>
		/// <value>The contacts.</value>
		public override AddressBookContact[] NewContacts
		{
			// Like Contacts, this only stores the array and queues nothing.
			get { return _newContacts; }
			set { _newContacts = value; }
		}

		/// <summary>
		/// Gets or sets the use frequency.
		/// </summary>
		/// <value>The use frequency.</value>
		public override int UseFrequency
		{
			get { return _use_frequency; }
			set
			{
				_use_frequency = value;

				AddDirectoryAttributeCreate("UseFrequency", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("UseFrequency", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the email.
		/// </summary>
		/// <value>The email.</value>
		public override string Email
		{
			get { return _email; }
			set
			{
				_email = value;

				AddDirectoryAttributeCreate("Email", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Email", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the company.
		/// </summary>
		/// <value>The company.</value>
		public override string Company
		{
			get { return _company; }
			set
			{
				_company = value;

				AddDirectoryAttributeCreate("Company", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Company", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the street.
		/// </summary>
		/// <value>The street.</value>
		public override string Street
		{
			get { return _street; }
			set
			{
				_street = value;

				AddDirectoryAttributeCreate("Street", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Street", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the city.
		/// </summary>
		/// <value>The city.</value>
		public override string City
		{
			get { return _city; }
			set
			{
				_city = value;

				AddDirectoryAttributeCreate("City", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("City", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the state.
		/// </summary>
		/// <value>The state.</value>
		public override string State
		{
			get { return _state; }
			set
			{
				_state = value;

				AddDirectoryAttributeCreate("State", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("State", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the zip.
		/// </summary>
		/// <value>The zip.</value>
		public override string Zip
		{
			get { return _zip; }
			set
			{
				_zip = value;

				AddDirectoryAttributeCreate("Zip", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Zip", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the country.
		/// </summary>
		/// <value>The country.</value>
		public override string Country
		{
			get { return _country; }
			set
			{
				_country = value;

				AddDirectoryAttributeCreate("Country", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Country", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the phone.
		/// </summary>
		/// <value>The phone.</value>
		public override string Phone
		{
			get { return _phone; }
			set
			{
				_phone = value;

				AddDirectoryAttributeCreate("Phone", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Phone", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the fax.
		/// </summary>
		/// <value>The fax.</value>
		public override string Fax
		{
			get { return _fax; }
			set
			{
				_fax = value;

				AddDirectoryAttributeCreate("Fax", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Fax", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the web.
		/// </summary>
		/// <value>The web.</value>
		public override string Web
		{
			get { return _web; }
			set
			{
				_web = value;

				AddDirectoryAttributeCreate("Web", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Web", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether this <see cref="AddressBookLdapGroup"/> is organization.
		/// </summary>
		/// <value><c>true</c> if organization; otherwise, <c>false</c>.</value>
		public override bool Organization
		{
			get { return _organization; }
			set
			{
				_organization = value;

				// bool.ToString yields "True" or "False", which Convert.ToBoolean in Init accepts
				// when the entry is read back.
				AddDirectoryAttributeCreate("Organization", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("Organization", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Gets or sets the string ID.
		/// </summary>
		/// <value>The string ID.</value>
		public override string StrID
		{
			get
			{
				// Lazily generated on first read and cached, so a later change of group name does
				// not change an already generated StrID; a generated value is not queued as an
				// attribute.
				if (string.IsNullOrEmpty(_str_id))
					_str_id = GenerateStrID(this);

				return _str_id;
			}
			set
			{
				_str_id = value;

				AddDirectoryAttributeCreate("StrID", value.ToString(CultureInfo.InvariantCulture));
				AddDirectoryAttributeModification("StrID", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Generates the str ID for LDAP group.
		/// </summary>
		/// <param name="group">AddressBook LDAP group.</param>
		/// <returns>StrID value.</returns>
		private static string GenerateStrID(AddressBookLdapGroup group)
		{
			// Example: a group named "Friends" gets StrID "Friends"; with an empty name and id 42
			// it gets "42".
			if (!string.IsNullOrEmpty(group._group_nm))
				return group._group_nm;
			else
				return group._id_group.ToString(CultureInfo.InvariantCulture);
		}

		#endregion

		/// <summary>
		/// Initializes this instance with the specified LDAP entry.
		/// </summary>
		/// <param name="ldapEntry">LDAP entry.</param>
		/// <param name="storage">AddressBook LDAP storage.</param>
		/// <param name="loadContacts">Specifies if contacts will be loaded from LDAP.</param>
		public void Init(SearchResultEntry ldapEntry, AddressBookLdapStorage storage, bool loadContacts)
		{
			// Keeping the entry's DN means GetDistinguishedName returns it as is and does not
			// build one from StrID.
			_distinguishedName = ldapEntry.DistinguishedName;

			List<AddressBookContact> contacts = new List<AddressBookContact>();

			foreach (System.Collections.DictionaryEntry entry in ldapEntry.Attributes)
			{
				DirectoryAttribute attr = (DirectoryAttribute)entry.Value;

				// Every attribute is kept raw, mapped or not, for GetLdapAttributeValue; the list
				// is never cleared, so calling Init twice appends duplicates.
				_ldapAttributes.Add(attr);

				// The group's own member attribute is read only when the settings say members are
				// listed on the group (SearchInContact false); the name match ignores case.
				if (string.Compare(attr.Name, _settings.Group.Contacts.SearchValue, StringComparison.InvariantCultureIgnoreCase) == 0 && !_settings.Group.Contacts.SearchInContact)
				{
					// currently processing "list of contacts" attribute
					if (loadContacts)
					{
						// load contacts in groups
						string[] contactValues = AddressBookLdapHelper.GetDirectoryAttributeValue(attr);
						foreach (string contact in contactValues)
						{
							// Each member value is resolved through the storage; values that
							// return null are skipped, so the loaded contacts can be fewer than
							// the attribute's values.
							AddressBookContact contactGet = storage.GetContact(contact, false);
							if (contactGet != null)
							{
								contacts.Add(contactGet);
							}
						}
					}
				}

				// process other attributes
				string value = AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attr);
				// Reverse lookup: Properties maps a property name (key) to an attribute name
				// (value); the key is lowercased and matched below, and keys the switch does not
				// list are ignored. Fields are set directly, not through the setters, so loading
				// queues nothing for create or modify.
				foreach (System.Collections.Generic.KeyValuePair<string, string> existingAttribute in _settings.Group.Properties)
					if (string.Compare(existingAttribute.Value, attr.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
						switch (existingAttribute.Key.ToLower())
						{
							case "idgroup":
								// Numeric text such as "12" becomes 12; non-numeric text throws a
								// FormatException, which aborts Init part way.
								_id_group = Convert.ToInt32(value);
								break;

							case "iduser":
								_id_user = Convert.ToInt32(value);
								break;

							case "groupname":
								_group_nm = Convert.ToString(value);
								break;

							case "usefrequency":
								_use_frequency = Convert.ToInt32(value);
								break;

							case "email":
								_email = Convert.ToString(value);
								break;

							case "company":
								_company = Convert.ToString(value);
								break;

							case "street":
								_street = Convert.ToString(value);
								break;

							case "city":
								_city = Convert.ToString(value);
								break;

							case "state":
								_state = Convert.ToString(value);
								break;

							case "zip":
								_zip = Convert.ToString(value);
								break;

							case "country":
								_country = Convert.ToString(value);
								break;

							case "phone":
								_phone = Convert.ToString(value);
								break;

							case "fax":
								_fax = Convert.ToString(value);
								break;

							case "web":
								_web = Convert.ToString(value);
								break;

							case "organization":
								_organization = Convert.ToBoolean(value);
								break;

							case "strid":
								_str_id = Convert.ToString(value);
								break;
						}

				// A matched extra attribute overwrites the default the constructor seeded.
				foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct otherProperty in _settings.Group.OtherProperties)
					if (string.Compare(otherProperty.Value, attr.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						if (_otherLdapAttributes.ContainsKey(otherProperty.Name))
							_otherLdapAttributes[otherProperty.Name] = Convert.ToString(value);
						else
							_otherLdapAttributes.Add(otherProperty.Name, Convert.ToString(value));
					}
			}

			// process contacts
			if (_settings.Group.Contacts.SearchInContact && loadContacts)
			{
				// When members are found by searching contacts, the storage looks them up for this
				// group; a null result leaves the list as it is.
				AddressBookLdapContact[] groupContacts = storage.GetGroupContacts(this);
				if (groupContacts != null)
					contacts.AddRange(groupContacts);
			}
			// Replaces the contacts even when loadContacts is false, leaving an empty array in
			// that case.
			_contacts = contacts.ToArray();
		}

		/// <summary>
		/// Gets the LPAN directory attributes for create.
		/// </summary>
		/// <returns>Directory attribute array.</returns>
		public DirectoryAttribute[] GetLdapAttributesForCreate()
		{
			// Every configured extra property is queued: a stored value goes in as is, and a
			// property absent from the dictionary or still holding the default the constructor
			// seeded falls back to its default with wildcards replaced using the group email.
			foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct otherProperty in _settings.Group.OtherProperties)
			{
				if (_otherLdapAttributes.ContainsKey(otherProperty.Name) && _otherLdapAttributes[otherProperty.Name] != otherProperty.DefaultValue)
				{
					AddDirectoryAttributeCreate(otherProperty.Name, _otherLdapAttributes[otherProperty.Name]);
				}
				else if (!string.IsNullOrEmpty(otherProperty.DefaultValue))
				{
					AddDirectoryAttributeCreate(otherProperty.Name, AddressBookLdapHelper.ReplaceWildcardsByEmail(otherProperty.DefaultValue, _email));
				}
			}

			// Both queues are cleared, so a second call returns only the extra properties queued
			// again by the loop above.
			DirectoryAttribute[] ret = _createAttributes.ToArray();
			_createAttributes.Clear();
			_modificationsAttribute.Clear();

			return ret;
		}

		/// <summary>
		/// Gets the LDAP directory attribute modifications for modify.
		/// </summary>
		/// <returns>Directory attribute array.</returns>
		public DirectoryAttributeModification[] GetLdapAttributesForModify()
		{
			// Extra properties are not added here, so only values queued by the setters or
			// SetOtherAttributeValue since the last Get call are returned.
			DirectoryAttributeModification[] ret = _modificationsAttribute.ToArray();
			_createAttributes.Clear();
			_modificationsAttribute.Clear();

			return ret;
		}

		/// <summary>
		/// Gets the LDAP attribute value.
		/// </summary>
		/// <param name="ldapAttributeName">Name of the LDAP attribute.</param>
		/// <returns>Attribute value.</returns>
		public string GetLdapAttributeValue(string ldapAttributeName)
		{
			// Searches only the raw attributes kept by Init; returns null when Init was never
			// called or no name matches, ignoring case.
			foreach (DirectoryAttribute attr in _ldapAttributes)
				if (string.Compare(ldapAttributeName, attr.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
					return AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attr);

			return null;
		}

		/// <summary>
		/// Gets the other ldap attributes names.
		/// </summary>
		/// <returns>The keys.</returns>
		public Dictionary<string, string>.KeyCollection GetOtherAttributesNames()
		{
			// Returns the live key view, so it reflects later additions made by
			// SetOtherAttributeValue.
			return _otherLdapAttributes.Keys;
		}

		/// <summary>
		/// Gets the value of the other attribute.
		/// </summary>
		/// <param name="attributeName">Name of the attribute.</param>
		/// <returns>Value of the other attribute.</returns>
		public string GetOtherAttributeValue(string attributeName)
		{
			// TryGetValue leaves the value null when the name is absent, so unknown names return
			// null.
			string value = null;
			_otherLdapAttributes.TryGetValue(attributeName, out value);
			return value;
		}

		/// <summary>
		/// Sets the value of the other attribute.
		/// </summary>
		/// <param name="attributeName">Name of the attribute.</param>
		/// <param name="value">Value of the other attribute.</param>
		public void SetOtherAttributeValue(string attributeName, string value)
		{
			// Only names the helper can map for a group are accepted; any other name is ignored
			// without storing or queuing anything.
			if (AddressBookLdapHelper.GetLdapAttributeNameByProperty(attributeName, _settings, AddressBookLdapEntryType.Group) != null)
			{
				if (_otherLdapAttributes.ContainsKey(attributeName))
					_otherLdapAttributes[attributeName] = value;
				else
					_otherLdapAttributes.Add(attributeName, value);

				AddDirectoryAttributeCreate(attributeName, value);
				AddDirectoryAttributeModification(attributeName, value);
			}
		}

		/// <summary>
		/// Gets the distinguished name.
		/// </summary>
		/// <param name="storage">AddressBook LDAP storage.</param>
		/// <returns>Distinguished name.</returns>
		public string GetDistinguishedName(AddressBookLdapStorage storage)
		{
			// Built once and cached from the attribute name mapped to StrID, the StrID and the
			// base DN after account wildcards are replaced; for example "cn", "Friends" and
			// "ou=groups,dc=x" give "cn=Friends,ou=groups,dc=x". Without a StrID mapping it stays
			// empty and empty is returned.
			if (string.IsNullOrEmpty(_distinguishedName))
			{
				if (_settings != null)
				{
					foreach (System.Collections.Generic.KeyValuePair<string, string> existingAttribute in _settings.Group.Properties)
						if (string.Compare(existingAttribute.Key, "StrID", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							_distinguishedName = string.Format("{0}={1},{2}", existingAttribute.Value, StrID, storage.ReplaceWildcardsByAccount(_settings.Ldap.BaseDn));
							break;
						}
				}
			}
			return _distinguishedName;
		}

		/// <summary>
		/// Sets the distinguished name.
		/// </summary>
		/// <param name="dn">Distinguished name.</param>
		public void SetDistinguishedName(string dn)
		{
			// Overrides the cached DN; GetDistinguishedName then returns this value and no longer
			// builds one.
			_distinguishedName = dn;
		}

		/// <summary>
		/// Adds the directory attribute to create to list.
		/// </summary>
		/// <param name="property">Property name.</param>
		/// <param name="value">Property value.</param>
		private void AddDirectoryAttributeCreate(string property, string value)
		{
			// The helper turns the property name into an attribute name through the group settings
			// before adding it to the list.
			AddressBookLdapHelper.AddDirectoryAttributeCreateToList(_createAttributes, property, value, _settings, AddressBookLdapEntryType.Group);
		}

		/// <summary>
		/// Adds the directory attribute modification to list.
		/// </summary>
		/// <param name="property">Property name.</param>
		/// <param name="value">Property value.</param>
		private void AddDirectoryAttributeModification(string property, string value)
		{
			AddressBookLdapHelper.AddDirectoryAttributeModificationToList(_modificationsAttribute, property, value, _settings, AddressBookLdapEntryType.Group);
		}
	}
}
