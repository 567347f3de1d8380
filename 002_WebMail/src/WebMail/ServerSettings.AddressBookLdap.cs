using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;
using System.DirectoryServices.Protocols;

namespace WebMail
{
	/// <summary>
	/// Class for operations with LDAP address book settings.
	/// </summary>
	public class AddressBookLdapSettings
	{
		private LdapSettings _ldapSettings = null;
		private ContactLdapSettings _contact = null;
		private GroupLdapSettings _group = null;
		private SearchFieldsSettings _searchFields = null;

		/// <summary>
		/// Gets server settings.
		/// </summary>
		public LdapSettings Ldap
		{
			get { return _ldapSettings; }
		}

		/// <summary>
		/// Gets contact settings.
		/// </summary>
		public ContactLdapSettings Contact
		{
			get { return _contact; }
		}

		/// <summary>
		/// Gets group settings.
		/// </summary>
		public GroupLdapSettings Group
		{
			get { return _group; }
		}

		/// <summary>
		/// Gets search fields settings.
		/// </summary>
		public SearchFieldsSettings SearchFields
		{
			get { return _searchFields; }
		}

		private AddressBookLdapSettings()
		{
			_ldapSettings = new LdapSettings();
			_contact = new ContactLdapSettings();
			_group = new GroupLdapSettings();
			_searchFields = new SearchFieldsSettings();
		}

		/// <summary>
		/// Loads address book ldap settings from XML file.
		/// </summary>
		/// <param name="filename">XML filename.</param>
		public static AddressBookLdapSettings Load(string filename)
		{
			AddressBookLdapSettings ldapSettings = new AddressBookLdapSettings();
			XmlDocument doc = new XmlDocument();
			try
			{
				doc.Load(filename);
			}
			catch (XmlException ex)
			{
				throw new WebMailLdapException("Invalid LDAP settings file.", ex);
			}
			catch (System.IO.IOException ex)
			{
				throw new WebMailIOException(ex);
			}
			catch (Exception ex)
			{
				throw new WebMailException(ex);
			}

			XPathNavigator xpathNavigator = doc.CreateNavigator();

			XPathNodeIterator xpathLdapIterator = xpathNavigator.Select("/AddressBook/Ldap");
			if (xpathLdapIterator.MoveNext())
			{
				ldapSettings._ldapSettings.LoadFromXml(xpathLdapIterator);
			}

			XPathNodeIterator xpathContactIterator = xpathNavigator.Select("/AddressBook/Contact");
			if (xpathContactIterator.MoveNext())
			{
				ldapSettings._contact.LoadFromXml(xpathContactIterator);
			}

			XPathNodeIterator xpathGroupIterator = xpathNavigator.Select("/AddressBook/Group");
			if (xpathGroupIterator.MoveNext())
			{
				ldapSettings._group.LoadFromXml(xpathGroupIterator);
			}

			XPathNodeIterator xpathSearchFieldsIterator = xpathNavigator.Select("/AddressBook/SearchFields");
			if (xpathSearchFieldsIterator.MoveNext())
			{
				ldapSettings._searchFields.LoadFromXml(xpathSearchFieldsIterator);
			}

			return ldapSettings;
		}

        /// <summary>
        /// Class is a collection of all LDAP server settings.
        /// </summary>
		public class LdapSettings
		{
			private string _host = null;
			private int _port = 389;
			private bool _useTls = false;
			private string _bindDn = null;
			private string _bindPassword = null;
			private AuthType _authType = AuthType.Basic;
			private string _baseDn = null;
			private bool _writable = false;

            /// <summary>
            /// Gets the server host name.
            /// </summary>
			public string Host
			{
				get { return _host; }
			}

            /// <summary>
            /// Gets the server port number.
            /// </summary>
			public int Port
			{
				get { return _port; }
			}

            /// <summary>
            /// Gets the value indicating whether need to use TLS.
            /// </summary>
			public bool UseTls
			{
				get { return _useTls; }
			}

            /// <summary>
            /// Gets the server credential BindDN.
            /// </summary>
			public string BindDn
			{
				get { return _bindDn; }
			}

            /// <summary>
            /// Gets the server credential BindPassword.
            /// </summary>
			public string BindPassword
			{
				get { return _bindPassword; }
			}

            /// <summary>
            /// Gets the authentication type.
            /// </summary>
			public AuthType AuthenticationType
			{
				get { return _authType; }
			}

            /// <summary>
            /// Gets the directory base DN.
            /// </summary>
			public string BaseDn
			{
				get { return _baseDn; }
			}

            /// <summary>
            /// Gets the value indicating whether ldap directory is writable.
            /// </summary>
			public bool Writable
			{
				get { return _writable; }
			}

			/// <summary>
			/// Loads ldap settings from XML file.
			/// </summary>
			/// <param name="xpathLdapIterator">XPath Iterator representing Ldap node.</param>
			public void LoadFromXml(XPathNodeIterator xpathLdapIterator)
			{
				XPathNodeIterator xpathHostIterator = xpathLdapIterator.Current.Select("Host");
				if (xpathHostIterator.MoveNext())
				{
					_host = xpathHostIterator.Current.Value;
				}

				XPathNodeIterator xpathPortIterator = xpathLdapIterator.Current.Select("Port");
				if (xpathPortIterator.MoveNext())
				{
					int port;
					if (int.TryParse(xpathPortIterator.Current.Value, out port)) _port = port;
				}

				XPathNodeIterator xpathUseTlsIterator = xpathLdapIterator.Current.Select("UseTls");
				if (xpathUseTlsIterator.MoveNext())
				{
					_useTls = xpathUseTlsIterator.Current.ValueAsBoolean;
				}

				XPathNodeIterator xpathBindDnIterator = xpathLdapIterator.Current.Select("BindDn");
				if (xpathBindDnIterator.MoveNext())
				{
					_bindDn = xpathBindDnIterator.Current.Value;
				}

				XPathNodeIterator xpathBindPasswordIterator = xpathLdapIterator.Current.Select("BindPassword");
				if (xpathBindPasswordIterator.MoveNext())
				{
					_bindPassword = xpathBindPasswordIterator.Current.Value;
				}

				XPathNodeIterator xpathAuthTypeIterator = xpathLdapIterator.Current.Select("AuthType");
				if (xpathAuthTypeIterator.MoveNext())
				{
					if (string.Compare(xpathAuthTypeIterator.Current.Value, "Anonymous", StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						_authType = AuthType.Anonymous;
					}
					else if (string.Compare(xpathAuthTypeIterator.Current.Value, "Sasl", StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						_authType = AuthType.Ntlm;
					}
					else // Basic
					{
						_authType = AuthType.Basic;
					}
				}

				XPathNodeIterator xpathBaseDnIterator = xpathLdapIterator.Current.Select("BaseDn");
				if (xpathBaseDnIterator.MoveNext())
				{
					_baseDn = xpathBaseDnIterator.Current.Value;
				}

				XPathNodeIterator xpathWritableIterator = xpathLdapIterator.Current.Select("Writable");
				if (xpathWritableIterator.MoveNext())
				{
					_writable = xpathWritableIterator.Current.ValueAsBoolean;
				}
			}
		}

		/// <summary>
		/// Base class for contact and group settings.
		/// </summary>
		public abstract class EntityLdapSettings
		{
			private string[] _searchClass = null;
			private string[] _createClass = null;

            /// <summary>
            /// Dictionary of properties
            /// </summary>
			public Dictionary<string, string> Properties = new Dictionary<string, string>();

            /// <summary>
            /// List of other properties
            /// </summary>
            public List<OtherPropertyStruct> OtherProperties = new List<OtherPropertyStruct>();


            /// <summary>
            /// Other properties structure.
            /// </summary>
            public struct OtherPropertyStruct
            {
                /// <summary>
                /// Name of property
                /// </summary>
                public string Name;

                /// <summary>
                /// Value of property
                /// </summary>
                public string Value;

                /// <summary>
                /// Default value of property
                /// </summary>
                public string DefaultValue;

                /// <summary>
                /// Loads other property structure.
                /// </summary>
                /// <param name="xpathPropertyIter">XmlPath Iterator object representing Property node.</param>
                public void LoadFromXml(XPathNodeIterator xpathPropertyIter)
                {
                    Name = xpathPropertyIter.Current.GetAttribute("name", "");
                    Value = xpathPropertyIter.Current.Value;
                    DefaultValue = xpathPropertyIter.Current.GetAttribute("defValue", "");
                }
            }

            /// <summary>
            /// Gets value for serach class informs about what classes the contact should have.
            /// </summary>
			public string[] SearchClass
			{
				get { return _searchClass; }
			}
            /// <summary>
            /// Gets value of CreateClass informs what classes should have a newly-created contact.
            /// </summary>
			public string[] CreateClass
			{
				get { return _createClass; }
			}

            /// <summary>
            /// Loads contact or group settings from XML file.
            /// </summary>
            /// <param name="xpathContactIter">XPath Iterator representing Contact or Group node.</param>
			public virtual void LoadFromXml(XPathNodeIterator xpathContactIter)
			{
				string searchClassAttr = xpathContactIter.Current.GetAttribute("searchClass", "");
				_searchClass = searchClassAttr.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

				string createClassAttr = xpathContactIter.Current.GetAttribute("createClass", "");
				_createClass = createClassAttr.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

				XPathNodeIterator xpathPropertyIter = xpathContactIter.Current.Select("*");
				while (xpathPropertyIter.MoveNext())
				{
					if (string.Compare(xpathPropertyIter.Current.Name, "OtherProperties", StringComparison.InvariantCultureIgnoreCase) == 0)
						continue;

					if (!Properties.ContainsKey(xpathPropertyIter.Current.Name))
					{
						if (!string.IsNullOrEmpty(xpathPropertyIter.Current.Value))
						{
							Properties.Add(xpathPropertyIter.Current.Name, xpathPropertyIter.Current.Value);
						}
					}
				}

				xpathPropertyIter = xpathContactIter.Current.Select("OtherProperties/Property");
				while (xpathPropertyIter.MoveNext())
				{
					OtherPropertyStruct otherProperty = new OtherPropertyStruct();
                    otherProperty.LoadFromXml(xpathPropertyIter);

                    string otherPropertyName = otherProperty.Name;
                    if (!OtherProperties.Exists(ops => ops.Name == otherPropertyName))
                    {
                        if (!string.IsNullOrEmpty(otherProperty.Value))
                        {
                            OtherProperties.Add(otherProperty);
                        }
                    }
				}
			}
		}

		/// <summary>
		/// Class is a collection of search fields settings.
		/// </summary>
		public class SearchFieldsSettings
		{
			private bool _wildcardSearch = false;
			private string[] _fields = null;

            /// <summary>
            /// Gets the value indicating whether need to use wildcard search.
            /// </summary>
			public bool WildcardSearch
			{
				get { return _wildcardSearch; }
			}

            /// <summary>
            /// List of field names.
            /// </summary>
			public string[] Fields
			{
				get { return _fields; }
			}

            /// <summary>
            /// Loads search fields settings from XML file.
            /// </summary>
            /// <param name="xpathSearchFieldsIterator">The XPathIterator object, representing SearchFields node of AddressBook.xml file.</param>
			public void LoadFromXml(XPathNodeIterator xpathSearchFieldsIterator)
			{
				string strWildcardSearch = xpathSearchFieldsIterator.Current.GetAttribute("wildcardsearch", "");
				if (!string.IsNullOrEmpty(strWildcardSearch))
				{
					_wildcardSearch = Convert.ToBoolean(strWildcardSearch);
				}

				XPathNodeIterator xpathFieldIterator = xpathSearchFieldsIterator.Current.Select("Field");
				List<string> arrFields = new List<string>();
				while (xpathFieldIterator.MoveNext())
				{
					arrFields.Add(xpathFieldIterator.Current.Value);
				}
				_fields = arrFields.ToArray();
			}
		}

		/// <summary>
		/// Class represents contact settings.
		/// </summary>
		public class ContactLdapSettings : EntityLdapSettings
		{
		}

		/// <summary>
		/// Class represents group settings.
		/// </summary>
		public class GroupLdapSettings : EntityLdapSettings
		{
            /// <summary>
            /// Struct of contacts settings.
            /// </summary>
			public struct ContactsSettings
			{
				public bool SearchInContact;
				public string SearchBy;
				public string SearchValue;
			}

			public ContactsSettings Contacts;

			public override void LoadFromXml(XPathNodeIterator xpathGroupIter)
			{
				base.LoadFromXml(xpathGroupIter);

				XPathNodeIterator xpathContactsIterator = xpathGroupIter.Current.Select("Contacts");
				if (xpathContactsIterator.MoveNext())
				{
					Contacts = new ContactsSettings();
					Contacts.SearchValue = xpathContactsIterator.Current.Value;
					Contacts.SearchBy = xpathContactsIterator.Current.GetAttribute("searchBy", "");
					bool.TryParse(xpathContactsIterator.Current.GetAttribute("searchInContact", ""), out Contacts.SearchInContact);
				}
			}
		}
	}
}
