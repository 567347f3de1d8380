/*
 * Represents an address book contact stored as an LDAP directory entry. Each property setter
 * stores its value in a field. It also queues the invariant-culture string form twice: once as an
 * attribute for creating a new entry and once as a modification for updating an existing one. Init
 * fills the fields straight from a search result without going through the setters, so loading an
 * entry queues nothing. The caller reads the pending changes with GetLdapAttributesForCreate or
 * GetLdapAttributesForModify, and either call empties both queues. The distinguished name is
 * either taken from the search result or built lazily from StrID and the configured base DN.
 */
using System;
using System.DirectoryServices.Protocols;
using System.Collections.Generic;
using MailBee.Mime;
using System.Globalization;
using System.Text;

namespace WebMail
{
	/// <summary>
	/// Contact whose scalar properties double as change tracking: a setter call is what makes a
	/// value go to the directory, and assigning the backing field directly does not.
	/// </summary>
	public class AddressBookLdapContact : AddressBookContact
	{

		/// <summary>
		/// Every setter below follows one pattern: assign the field, then queue the same string for
		/// both create and modify. The entity does not yet know whether it will be added or
		/// updated.
		/// </summary>
		public override Int64 IDAddr
		{
			get { return _id_addr; }
			set
			{
				_id_addr = value;
				// Numbers are written with the invariant culture so that Init can parse them back
				// with Convert regardless of the server's locale.
				this.AddDirectoryAttributeCreate("IDAddr", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("IDAddr", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override Int32 IDUser
		{
			get { return _id_user; }
			set
			{
				_id_user = value;
				this.AddDirectoryAttributeCreate("IDUser", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("IDUser", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HEmail
		{
			get { return _email; }
			set
			{
				// String setters call ToString on the incoming value. A null value therefore
				// throws NullReferenceException after the field has been assigned but before
				// either queue is touched.
				_email = value;
				this.AddDirectoryAttributeCreate("HEmail", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HEmail", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String FullName
		{
			get { return _full_nm; }
			set
			{
				_full_nm = value;
				this.AddDirectoryAttributeCreate("FullName", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("FullName", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String Notes
		{
			get { return _notes; }
			set
			{
				_notes = value;
				this.AddDirectoryAttributeCreate("Notes", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("Notes", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		/// <summary>
		/// Boolean.ToString writes "True" or "False", which Convert.ToBoolean in Init accepts when
		/// the entry is read back.
		/// </summary>
		public override Boolean UseFriendlyName
		{
			get { return _use_friendly_nm; }
			set
			{
				_use_friendly_nm = value;
				this.AddDirectoryAttributeCreate("UseFriendlyName", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("UseFriendlyName", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HStreet
		{
			get { return _h_street; }
			set
			{
				_h_street = value;
				this.AddDirectoryAttributeCreate("HStreet", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HStreet", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HCity
		{
			get { return _h_city; }
			set
			{
				_h_city = value;
				this.AddDirectoryAttributeCreate("HCity", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HCity", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HState
		{
			get { return _h_state; }
			set
			{
				_h_state = value;
				this.AddDirectoryAttributeCreate("HState", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HState", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HZip
		{
			get { return _h_zip; }
			set
			{
				_h_zip = value;
				this.AddDirectoryAttributeCreate("HZip", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HZip", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HCountry
		{
			get { return _h_country; }
			set
			{
				_h_country = value;
				this.AddDirectoryAttributeCreate("HCountry", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HCountry", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HPhone
		{
			get { return _h_phone; }
			set
			{
				_h_phone = value;
				this.AddDirectoryAttributeCreate("HPhone", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HPhone", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HFax
		{
			get { return _h_fax; }
			set
			{
				_h_fax = value;
				this.AddDirectoryAttributeCreate("HFax", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HFax", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HMobile
		{
			get { return _h_mobile; }
			set
			{
				_h_mobile = value;
				this.AddDirectoryAttributeCreate("HMobile", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HMobile", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String HWeb
		{
			get { return _h_web; }
			set
			{
				_h_web = value;
				this.AddDirectoryAttributeCreate("HWeb", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("HWeb", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BEmail
		{
			get { return _b_email; }
			set
			{
				_b_email = value;
				this.AddDirectoryAttributeCreate("BEmail", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BEmail", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BCompany
		{
			get { return _b_company; }
			set
			{
				_b_company = value;
				this.AddDirectoryAttributeCreate("BCompany", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BCompany", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BStreet
		{
			get { return _b_street; }
			set
			{
				_b_street = value;
				this.AddDirectoryAttributeCreate("BStreet", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BStreet", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BCity
		{
			get { return _b_city; }
			set
			{
				_b_city = value;
				this.AddDirectoryAttributeCreate("BCity", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BCity", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BState
		{
			get { return _b_state; }
			set
			{
				_b_state = value;
				this.AddDirectoryAttributeCreate("BState", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BState", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BZip
		{
			get { return _b_zip; }
			set
			{
				_b_zip = value;
				this.AddDirectoryAttributeCreate("BZip", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BZip", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BCountry
		{
			get { return _b_country; }
			set
			{
				_b_country = value;
				this.AddDirectoryAttributeCreate("BCountry", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BCountry", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BJobTitle
		{
			get { return _b_job_title; }
			set
			{
				_b_job_title = value;
				this.AddDirectoryAttributeCreate("BJobTitle", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BJobTitle", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BDepartment
		{
			get { return _b_department; }
			set
			{
				_b_department = value;
				this.AddDirectoryAttributeCreate("BDepartment", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BDepartment", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BOffice
		{
			get { return _b_office; }
			set
			{
				_b_office = value;
				this.AddDirectoryAttributeCreate("BOffice", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BOffice", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BPhone
		{
			get { return _b_phone; }
			set
			{
				_b_phone = value;
				this.AddDirectoryAttributeCreate("BPhone", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BPhone", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BFax
		{
			get { return _b_fax; }
			set
			{
				_b_fax = value;
				this.AddDirectoryAttributeCreate("BFax", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BFax", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String BWeb
		{
			get { return _b_web; }
			set
			{
				_b_web = value;
				this.AddDirectoryAttributeCreate("BWeb", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BWeb", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		/// <summary>
		/// Byte is written as plain digits. Init reads it with Convert.ToByte, so a stored value
		/// above 255 would throw OverflowException on load.
		/// </summary>
		public override Byte BirthdayDay
		{
			get { return _birthday_day; }
			set
			{
				_birthday_day = value;
				this.AddDirectoryAttributeCreate("BirthdayDay", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BirthdayDay", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override Byte BirthdayMonth
		{
			get { return _birthday_month; }
			set
			{
				_birthday_month = value;
				this.AddDirectoryAttributeCreate("BirthdayMonth", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BirthdayMonth", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override Int16 BirthdayYear
		{
			get { return _birthday_year; }
			set
			{
				_birthday_year = value;
				this.AddDirectoryAttributeCreate("BirthdayYear", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("BirthdayYear", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override String OtherEmail
		{
			get { return _other_email; }
			set
			{
				_other_email = value;
				this.AddDirectoryAttributeCreate("OtherEmail", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("OtherEmail", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		/// <summary>
		/// The enum is stored as its numeric byte value, not its name; for example a member with
		/// value 2 is written as "2". Init casts Convert.ToByte back to the enum.
		/// </summary>
		public override ContactPrimaryEmail PrimaryEmail
		{
			get { return _primary_email; }
			set
			{
				_primary_email = value;
				this.AddDirectoryAttributeCreate("PrimaryEmail", ((Byte)value).ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("PrimaryEmail", ((Byte)value).ToString(CultureInfo.InvariantCulture));
			}
		}
		public override Int64 IDAddrPrev
		{
			get { return _id_addr_prev; }
			set
			{
				_id_addr_prev = value;
				this.AddDirectoryAttributeCreate("IDAddrPrev", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("IDAddrPrev", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override Boolean Tmp
		{
			get { return _tmp; }
			set
			{
				_tmp = value;
				this.AddDirectoryAttributeCreate("Tmp", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("Tmp", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		/// <summary>
		/// Groups are not queued as attributes. Init fills them from storage.GetContactGroups
		/// instead.
		/// </summary>
		public override AddressBookGroup[] Groups
		{
			get { return _groups; }
			set { _groups = value; }
		}
		public override Int32 UseFrequency
		{
			get { return _use_frequency; }
			set
			{
				_use_frequency = value;
				this.AddDirectoryAttributeCreate("UseFrequency", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("UseFrequency", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		public override Boolean AutoCreate
		{
			get { return _auto_create; }
			set
			{
				_auto_create = value;
				this.AddDirectoryAttributeCreate("AutoCreate", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("AutoCreate", value.ToString(CultureInfo.InvariantCulture));
			}
		}
		/// <summary>
		/// Acts as the entry's naming value; GetDistinguishedName uses it for the leading RDN.
		/// </summary>
		public override String StrID
		{
			get
			{
				// A generated StrID is cached in the field but is not queued, so it only reaches
				// the directory through the DN or a later explicit set.
				if (String.IsNullOrEmpty(_str_id))
					_str_id = AddressBookLdapContact.GenerateStrID(this);
				return _str_id;
			}
			set
			{
				_str_id = value;
				this.AddDirectoryAttributeCreate("StrID", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("StrID", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		/// <summary>
		/// Picks the first non-empty source in this order: full name, home email, business email,
		/// other email, and finally IDAddr. For emails, the result is whatever
		/// EmailAddress.GetAccountNameFromEmail returns. With no names or emails and IDAddr never
		/// set, the result is "0".
		/// </summary>
		private static String GenerateStrID(AddressBookLdapContact contact)
		{
			if (!String.IsNullOrEmpty(contact._full_nm))
				return contact._full_nm;
			else if (!String.IsNullOrEmpty(contact._email))
				return EmailAddress.GetAccountNameFromEmail(contact._email);
			else if (!String.IsNullOrEmpty(contact._b_email))
				return EmailAddress.GetAccountNameFromEmail(contact._b_email);
			else if (!String.IsNullOrEmpty(contact._other_email))
				return EmailAddress.GetAccountNameFromEmail(contact._other_email);
			else
				return contact._id_addr.ToString(CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// The invariant culture formats dates as "MM/dd/yyyy HH:mm:ss", and Init parses that
		/// format with the same culture.
		/// </summary>
		public override DateTime DateModified
		{
			get { return _date_modified; }
			set
			{
				_date_modified = value;
				this.AddDirectoryAttributeCreate("DateModified", value.ToString(CultureInfo.InvariantCulture));
				this.AddDirectoryAttributeModification("DateModified", value.ToString(CultureInfo.InvariantCulture));
			}
		}

		#region private data

		/// <summary>
		/// Mapping of properties to LDAP attribute names, base DN and extra properties. Every other
		/// member reads it, and the constructor dereferences it at once, so it must not be null.
		/// </summary>
		protected AddressBookLdapSettings _settings = null;
		/// <summary>
		/// Pending attributes for an add request. The setters fill it in step with
		/// _modificationsAttribute.
		/// </summary>
		protected List<DirectoryAttribute> _createAttributes = new List<DirectoryAttribute>();
		/// <summary>
		/// Pending changes for a modify request. It is cleared together with _createAttributes
		/// whenever either queue is drained.
		/// </summary>
		protected List<DirectoryAttributeModification> _modificationsAttribute = new List<DirectoryAttributeModification>();
		/// <summary>
		/// Empty until Init, SetDistinguishedName or GetDistinguishedName fills it. Once it is
		/// non-empty it is never recomputed.
		/// </summary>
		protected String _distinguishedName = String.Empty;
		/// <summary>
		/// Raw attributes copied from the search result in Init, in the order the server returned
		/// them.
		/// </summary>
		protected List<DirectoryAttribute> _ldapAttributes = new List<DirectoryAttribute>();
		/// <summary>
		/// Extra configured properties keyed by property name. Values start as configured defaults
		/// and are overwritten by loaded or set values.
		/// </summary>
		protected Dictionary<String, String> _otherLdapAttributes = new Dictionary<String, String>();

		#endregion

		/// <summary>
		/// Seeds every extra property with its default value. If two configured entries share a
		/// name, the first default is kept.
		/// </summary>
		public AddressBookLdapContact(AddressBookLdapSettings settings)
		{
			_settings = settings;
			foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct ldapProperty in _settings.Contact.OtherProperties)
			{
				if (!_otherLdapAttributes.ContainsKey(ldapProperty.Name))
					_otherLdapAttributes.Add(ldapProperty.Name, ldapProperty.DefaultValue);
			}
		}

		/// <summary>
		/// Loads the contact from a search result. A settings entry maps a property name (the key)
		/// to an LDAP attribute name (the value), and names are compared case-insensitively. Fields
		/// are assigned directly, so nothing is queued. A value that Convert cannot parse throws
		/// and aborts the load part way.
		/// </summary>
		public void Init(SearchResultEntry ldapEntry, AddressBookLdapStorage storage)
		{
			String[] searchAttributeValues = null;
			// Keeping the server's DN means GetDistinguishedName returns it instead of building
			// one from StrID.
			_distinguishedName = ldapEntry.DistinguishedName;

			foreach (System.Collections.DictionaryEntry de in ldapEntry.Attributes)
			{
				// Enumerating the attribute collection yields DictionaryEntry pairs, and the
				// DirectoryAttribute is the value.
				DirectoryAttribute attribute = (DirectoryAttribute)de.Value;
				_ldapAttributes.Add(attribute);

				// When groups are found through an attribute of the contact, the values of the
				// attribute named by SearchValue are kept. If several attributes match, the last
				// one seen wins.
				if (_settings.Group.Contacts.SearchInContact)
				{
					if (String.Compare(attribute.Name, _settings.Group.Contacts.SearchValue, StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						searchAttributeValues = AddressBookLdapHelper.GetDirectoryAttributeValue(attribute);
					}
				}
				
				// A multi-valued attribute is collapsed into one string by the helper before any
				// conversion.
				String valueConcat = AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attribute);

				foreach (KeyValuePair<string, string> item in _settings.Contact.Properties)
				{
					if (String.Compare(item.Value, attribute.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						// Keys outside this list fall through with no effect. Groups and Tmp have
						// no case here, so they are never loaded from the entry.
						switch (item.Key.ToLower())
						{
							case "idaddr":
								_id_addr = Convert.ToInt64(valueConcat);
								break;
							case "iduser":
								_id_user = Convert.ToInt32(valueConcat);
								break;
							case "hemail":
								_email = Convert.ToString(valueConcat);
								break;
							case "fullname":
								_full_nm = Convert.ToString(valueConcat);
								break;
							case "notes":
								_notes = Convert.ToString(valueConcat);
								break;
							case "usefriendlyname":
								_use_friendly_nm = Convert.ToBoolean(valueConcat);
								break;
							case "hstreet":
								_h_street = Convert.ToString(valueConcat);
								break;
							case "hcity":
								_h_city = Convert.ToString(valueConcat);
								break;
							case "hstate":
								_h_state = Convert.ToString(valueConcat);
								break;
							case "hzip":
								_h_zip = Convert.ToString(valueConcat);
								break;
							case "hcountry":
								_h_country = Convert.ToString(valueConcat);
								break;
							case "hphone":
								_h_phone = Convert.ToString(valueConcat);
								break;
							case "hfax":
								_h_fax = Convert.ToString(valueConcat);
								break;
							case "hmobile":
								_h_mobile = Convert.ToString(valueConcat);
								break;
							case "hweb":
								_h_web = Convert.ToString(valueConcat);
								break;
							case "bemail":
								_b_email = Convert.ToString(valueConcat);
								break;
							case "bcompany":
								_b_company = Convert.ToString(valueConcat);
								break;
							case "bstreet":
								_b_street = Convert.ToString(valueConcat);
								break;
							case "bcity":
								_b_city = Convert.ToString(valueConcat);
								break;
							case "bstate":
								_b_state = Convert.ToString(valueConcat);
								break;
							case "bzip":
								_b_zip = Convert.ToString(valueConcat);
								break;
							case "bcountry":
								_b_country = Convert.ToString(valueConcat);
								break;
							case "bjobtitle":
								_b_job_title = Convert.ToString(valueConcat);
								break;
							case "bdepartment":
								_b_department = Convert.ToString(valueConcat);
								break;
							case "boffice":
								_b_office = Convert.ToString(valueConcat);
								break;
							case "bphone":
								_b_phone = Convert.ToString(valueConcat);
								break;
							case "bfax":
								_b_fax = Convert.ToString(valueConcat);
								break;
							case "bweb":
								_b_web = Convert.ToString(valueConcat);
								break;
							case "birthdayday":
								_birthday_day = Convert.ToByte(valueConcat);
								break;
							case "birthdaymonth":
								_birthday_month = Convert.ToByte(valueConcat);
								break;
							case "birthdayyear":
								_birthday_year = Convert.ToInt16(valueConcat);
								break;
							case "otheremail":
								_other_email = Convert.ToString(valueConcat);
								break;
							case "primaryemail":
								_primary_email = (ContactPrimaryEmail)Convert.ToByte(valueConcat);
								break;
							case "idaddrprev":
								_id_addr_prev = Convert.ToInt64(valueConcat);
								break;
							case "usefrequency":
								_use_frequency = Convert.ToInt32(valueConcat);
								break;
							case "strid":
								_str_id = Convert.ToString(valueConcat);
								break;
							case "datemodified":
								_date_modified = Convert.ToDateTime(valueConcat, CultureInfo.InvariantCulture);
								break;
						}
					}
				}

				// Extra properties match on their attribute name as well, and the loaded value
				// replaces the constructor default.
				foreach (var item in _settings.Contact.OtherProperties)
				{
					if (String.Compare(item.Value, attribute.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						if (_otherLdapAttributes.ContainsKey(item.Name))
							_otherLdapAttributes[item.Name] = Convert.ToString(valueConcat);
						else
							_otherLdapAttributes.Add(item.Name, Convert.ToString(valueConcat));
					}
				}
			}

			// Group lookup uses the raw _str_id field as loaded, not the StrID getter, so no
			// generated value is passed. A null storage skips the lookup and leaves _groups as it
			// was.
			if (storage != null)
				_groups = storage.GetContactGroups(_str_id, false, searchAttributeValues);
		}

		/// <summary>
		/// Adds the extra properties, then returns everything queued for an add. If a value differs
		/// from its default and is non-empty, it is sent as is. A value equal to its default, or
		/// one missing from the dictionary, sends the default after email wildcard substitution,
		/// but only if that default is non-empty. A value changed to an empty string is sent in
		/// neither case.
		/// </summary>
		public DirectoryAttribute[] GetLdapAttributesForCreate()
		{
			foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct ldapProperty in _settings.Contact.OtherProperties)
			{
				if (_otherLdapAttributes.ContainsKey(ldapProperty.Name) && _otherLdapAttributes[ldapProperty.Name] != ldapProperty.DefaultValue)
				{
					if (!String.IsNullOrEmpty(_otherLdapAttributes[ldapProperty.Name]))
						this.AddDirectoryAttributeCreate(ldapProperty.Name, _otherLdapAttributes[ldapProperty.Name]);
				}
				else if (!String.IsNullOrEmpty(ldapProperty.DefaultValue))
				{
					// The default is expanded against the home email field, so HEmail should be
					// set before this call.
					this.AddDirectoryAttributeCreate(ldapProperty.Name, AddressBookLdapHelper.ReplaceWildcardsByEmail(ldapProperty.DefaultValue, _email));
				}
			}

			// Draining clears the modify queue too, so values created here are not sent again by a
			// following GetLdapAttributesForModify.
			DirectoryAttribute[] items = _createAttributes.ToArray();
			_createAttributes.Clear();
			_modificationsAttribute.Clear();
			return items;
		}

		/// <summary>
		/// Returns changes made through setters or SetOtherAttributeValue since the last drain. It
		/// also discards the pending create list.
		/// </summary>
		public DirectoryAttributeModification[] GetLdapAttributesForModify()
		{
			DirectoryAttributeModification[] items = _modificationsAttribute.ToArray();
			_createAttributes.Clear();
			_modificationsAttribute.Clear();
			return items;
		}

		/// <summary>
		/// Returns the dictionary's live key view, so it reflects later additions.
		/// </summary>
		public Dictionary<String, String>.KeyCollection GetOtherAttributesNames()
		{
			return _otherLdapAttributes.Keys;
		}

		/// <summary>
		/// Returns null for a name that has no entry, because TryGetValue leaves the out value at
		/// its default.
		/// </summary>
		public String GetOtherAttributeValue(String attributeName)
		{
			String value = null;
			_otherLdapAttributes.TryGetValue(attributeName, out value);
			return value;
		}

		/// <summary>
		/// Applies only when the helper can map the property name to an LDAP attribute. An unmapped
		/// name is ignored silently, with nothing stored or queued.
		/// </summary>
		public void SetOtherAttributeValue(String attributeName, String value)
		{
			if (AddressBookLdapHelper.GetLdapAttributeNameByProperty(attributeName, _settings, AddressBookLdapEntryType.Contact) != null)
			{
				if (_otherLdapAttributes.ContainsKey(attributeName))
					_otherLdapAttributes[attributeName] = value;
				else
					_otherLdapAttributes.Add(attributeName, value);
				// Queued under the property name, like the typed setters, so the helper can
				// resolve the LDAP attribute name.
				this.AddDirectoryAttributeCreate(attributeName, value);
				this.AddDirectoryAttributeModification(attributeName, value);
			}
		}

		/// <summary>
		/// Builds "&lt;attr&gt;=&lt;escaped StrID&gt;,&lt;base DN&gt;" on first use, where attr is
		/// the attribute mapped to StrID. For example, with "cn" and StrID "Smith, Jo", the result
		/// starts with "cn=Smith\, Jo,". If there is no StrID mapping or no settings, it returns an
		/// empty string. Storage is used only while building and must be non-null then.
		/// </summary>
		public String GetDistinguishedName(AddressBookLdapStorage storage)
		{
			if (String.IsNullOrEmpty(_distinguishedName))
			{
				if (_settings != null)
				{
					foreach (KeyValuePair<string, string> item in _settings.Contact.Properties)
					{
						if (String.Compare(item.Key, "StrID", StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							// Reading StrID here may generate it through GenerateStrID if nothing
							// was loaded or set.
							_distinguishedName = String.Format("{0}={1},{2}", item.Value, EscapeDnValue(StrID), storage.ReplaceWildcardsByAccount(_settings.Ldap.BaseDn));
							break;
						}
					}
				}
			}
			return _distinguishedName;
		}

		/// <summary>
		/// Overrides any loaded or cached DN; the next GetDistinguishedName returns this value
		/// unchanged.
		/// </summary>
		public void SetDistinguishedName(String dn)
		{
			_distinguishedName = dn;
		}

		/// <summary>
		/// Escapes a value for use in a DN. Separators and quoting characters get a backslash, and
		/// NUL becomes "\00". A '#' is escaped only at the start, and a space only at either end.
		/// For example "#a b " becomes "\#a b\ ". Null or empty input is returned unchanged.
		/// </summary>
		private static String EscapeDnValue(String value)
		{
			if (String.IsNullOrEmpty(value))
				return value;
			// The extra 8 is only initial capacity; the builder grows if more escapes are needed.
			StringBuilder sb = new StringBuilder(value.Length + 8);
			for (int i = 0; i < value.Length; i++)
			{
				char c = value[i];
				switch (c)
				{
					case ',':
					case '+':
					case '"':
					case '\\':
					case '<':
					case '>':
					case ';':
					case '=':
						sb.Append('\\').Append(c);
						break;
					case '\0':
						sb.Append("\\00");
						break;
					case '#':
						if (i == 0)
							sb.Append('\\');
						sb.Append(c);
						break;
					case ' ':
						// For a single-space value, i is both first and last, yet only one
						// backslash is added, giving "\ ".
						if (i == 0 || i == value.Length - 1)
							sb.Append('\\');
						sb.Append(c);
						break;
					default:
						sb.Append(c);
						break;
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// Forwards to the shared helper with this contact's settings and the Contact entry type,
		/// which select how the property name is resolved.
		/// </summary>
		private void AddDirectoryAttributeCreate(String property, String value)
		{
			AddressBookLdapHelper.AddDirectoryAttributeCreateToList(_createAttributes, property, value, _settings, AddressBookLdapEntryType.Contact);
		}

		/// <summary>
		/// The modify-side counterpart of AddDirectoryAttributeCreate, using the same settings and
		/// entry type.
		/// </summary>
		private void AddDirectoryAttributeModification(String property, String value)
		{
			AddressBookLdapHelper.AddDirectoryAttributeModificationToList(_modificationsAttribute, property, value, _settings, AddressBookLdapEntryType.Contact);
		}

	}
}
