using System;
using System.Data;
using System.DirectoryServices.Protocols;
using System.Text;
using System.Collections.Generic;

using MailBee;
using MailBee.Net;
using MailBee.Mime;

namespace WebMail
{
	/// <summary>
	/// Summary description for AddressBookLdapHelper.
	/// </summary>
	public class AddressBookLdapHelper
	{
        /// <summary>
        /// Returns LDAP attribute name by property name.
        /// </summary>
        /// <param name="property">Property name.</param>
        /// <param name="settings">Settings object reference.</param>
        /// <param name="entry">LDAP entry object reference.</param>
        /// <returns>LDAP attribute name.</returns>
        public static string GetLdapAttributeNameByProperty(string property, AddressBookLdapSettings settings, AddressBookLdapEntryType entry)
        {
            Dictionary<string, string> properties = null;
            List<AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct> otherProperties = null;
            if (entry == AddressBookLdapEntryType.Contact)
            {
                properties = settings.Contact.Properties;
                otherProperties = settings.Contact.OtherProperties;
            }
            else if (entry == AddressBookLdapEntryType.Group)
            {
                properties = settings.Group.Properties;
                otherProperties = settings.Group.OtherProperties;
            }
            if (properties != null)
            {
                foreach (KeyValuePair<string, string> pair in properties)
                {
                    if (string.Compare(property, pair.Key, StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        return pair.Value;
                    }
                }
            }
            if (otherProperties != null)
            {
                foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct ops in otherProperties)
                {
                    if (string.Compare(property, ops.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        return ops.Value;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns property name by LDAP attribute name.
        /// </summary>
        /// <param name="attribute">LDAP attribute name.</param>
        /// <param name="settings">Settings object reference.</param>
        /// <param name="entry">LDAP entry object reference.</param>
        /// <returns>Property name.</returns>
        public static string GetPropertyNameByLdapAttribute(string attribute, AddressBookLdapSettings settings, AddressBookLdapEntryType entry)
        {
            Dictionary<string, string> properties = null;
            List<AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct> otherProperties = null;
            if (entry == AddressBookLdapEntryType.Contact)
            {
                properties = settings.Contact.Properties;
                otherProperties = settings.Contact.OtherProperties;
            }
            else if (entry == AddressBookLdapEntryType.Group)
            {
                properties = settings.Group.Properties;
                otherProperties = settings.Group.OtherProperties;
            }
            if (properties != null)
            {
                foreach (KeyValuePair<string, string> pair in properties)
                {
                    if (string.Compare(attribute, pair.Value, StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        return pair.Key;
                    }
                }
            }
            if (otherProperties != null)
            {
                foreach (AddressBookLdapSettings.EntityLdapSettings.OtherPropertyStruct ops in otherProperties)
                {
                    if (string.Compare(attribute, ops.Value, StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        return ops.Name;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns string value of the specified contact property.
        /// </summary>
        /// <param name="contact">Contact object reference.</param>
        /// <param name="propertyName">Property name.</param>
        /// <returns>String value of the specified property.</returns>
        public static string GetContactPropertyValueAsString(AddressBookLdapContact contact, string propertyName)
        {
            string lowerPropertyName = propertyName.ToLower(System.Globalization.CultureInfo.InvariantCulture);

            switch (lowerPropertyName)
            {
                case "idaddr": return contact.IDAddr.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "iduser": return contact.IDUser.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "hemail": return contact.HEmail;
                case "fullname": return contact.FullName;
                case "notes": return contact.Notes;
                case "usefriendlyname": return contact.UseFriendlyName.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "hstreet": return contact.HStreet;
                case "hcity": return contact.HCity;
                case "hstate": return contact.HState;
                case "hzip": return contact.HZip;
                case "hcountry": return contact.HCountry;
                case "hphone": return contact.HPhone;
                case "hfax": return contact.HFax;
                case "hmobile": return contact.HMobile;
                case "hweb": return contact.HWeb;
                case "bemail": return contact.BEmail;
                case "bcompany": return contact.BCompany;
                case "bstreet": return contact.BStreet;
                case "bcity": return contact.BCity;
                case "bstate": return contact.BState;
                case "bzip": return contact.BZip;
                case "bcountry": return contact.BCountry;
                case "bjobtitle": return contact.BJobTitle;
                case "bdepartment": return contact.BDepartment;
                case "boffice": return contact.BOffice;
                case "bphone": return contact.BPhone;
                case "bfax": return contact.BFax;
                case "bweb": return contact.BWeb;
                case "birthdayday": return contact.BirthdayDay.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "birthdaymonth": return contact.BirthdayMonth.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "birthdayyear": return contact.BirthdayYear.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "otheremail": return contact.OtherEmail;
                case "primaryemail": return ((byte)contact.PrimaryEmail).ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "idaddrprev": return contact.IDAddrPrev.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "usefrequency": return contact.UseFrequency.ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "strid": return contact.StrID;
                case "datemodified": return contact.DateModified.ToString(System.Globalization.CultureInfo.InvariantCulture);
            }
            return string.Empty;
        }

        /// <summary>
        /// Adds DirectoryAttribute to the list using specified property's value.
        /// If attribute with the same name already exists, it will be replaced.
        /// </summary>
        /// <param name="dest">Destination.</param>
        /// <param name="property">Property name.</param>
        /// <param name="value">Property value.</param>
        /// <param name="settings">AddressBookLdapSettings object reference.</param>
        public static void AddDirectoryAttributeCreateToList(List<DirectoryAttribute> dest, string property, string value, AddressBookLdapSettings settings, AddressBookLdapEntryType entryType)
        {
            string attributeName = GetLdapAttributeNameByProperty(property, settings, entryType);
            if (attributeName != null)
            {
                if (!string.IsNullOrEmpty(value))
                {
                    DirectoryAttribute attribute = new DirectoryAttribute(attributeName, value);
                    int index = dest.FindIndex(delegate(DirectoryAttribute da) {
                        return string.Compare(attribute.Name, da.Name, StringComparison.InvariantCultureIgnoreCase) == 0;
                    });
                    if (index >= 0)
                    {
                        dest[index] = attribute;
                    }
                    else
                    {
                        dest.Add(attribute);
                    }
                }
            }
        }

        /// <summary>
        /// Adds DirectoryAttributeModification to the list using specified property's value.
        /// If attribute with the same name already exists, it will be replaced.
        /// </summary>
        /// <param name="dest">Destination.</param>
        /// <param name="property">Property name.</param>
        /// <param name="value">Property value. Empty value will cause all values to be deleted.</param>
        /// <param name="settings">Currently used AddressBookLdapSettings object reference.</param>
        public static void AddDirectoryAttributeModificationToList(List<DirectoryAttributeModification> dest, string property, string value, AddressBookLdapSettings settings, AddressBookLdapEntryType entryType)
        {
            string attributeName = GetLdapAttributeNameByProperty(property, settings, entryType);
            if (attributeName != null)
            {
                DirectoryAttributeModification attribute = new DirectoryAttributeModification();
                attribute.Name = attributeName;
                attribute.Operation = DirectoryAttributeOperation.Replace;
                if (!string.IsNullOrEmpty(value))
                {
                    attribute.Add(value);
                }
                else
                {
                    attribute.Clear();
                }
                int index = dest.FindIndex(delegate(DirectoryAttributeModification da) {
                    return string.Compare(attribute.Name, da.Name, StringComparison.InvariantCultureIgnoreCase) == 0;
                });
                if (index >= 0)
                {
                    dest[index] = attribute;
                }
                else
                {
                    dest.Add(attribute);
                }
            }
        }

        /// <summary>
        /// Replaces wildcards in string (%e, %u, %d).
        /// </summary>
        /// <param name="source">Source string.</param>
        /// <param name="email">Email address.</param>
        /// <returns>String with wildcards replaced.</returns>
        public static string ReplaceWildcardsByEmail(string source, string email)
        {
            StringBuilder sb = new StringBuilder(source);
            if (!string.IsNullOrEmpty(source))
            {
                sb.Replace("%e", email);
                sb.Replace("%u", EmailAddress.GetAccountNameFromEmail(email));
                sb.Replace("%d", EmailAddress.GetDomainFromEmail(email));
                return sb.ToString();
            }
            return string.Empty;
        }

        /// <summary>
        /// Escapes LDAP filter field value.
        /// </summary>
        /// <param name="value">Value.</param>
        /// <returns>Processed value.</returns>
        public static string EscapeLdapFilterValue(string value)
        {
            StringBuilder sb = new StringBuilder(value);
            sb.Replace("\\", "\\5c");
            sb.Replace("(", "\\28");
            sb.Replace(")", "\\29");
            return sb.ToString();
        }

        /// <summary>
        /// Creates LDAP search filter for specified object classes and field's values.
        /// </summary>
        /// <param name="objectClasses">List of object classes.</param>
        /// <param name="andClasses">True if object classes are connected by AND, false if by OR.</param>
        /// <param name="fields">List of LDAP attribute names to search.</param>
        /// <param name="value">String to search for.</param>
        /// <returns>LDAP search filter string.</returns>
        public static string CreateLdapSearchFilter(string[] objectClasses, bool andClasses, string[] fields, string value)
        {
            StringBuilder sb = new StringBuilder(string.Format("({0}", (andClasses) ? "&" : "|"));
            foreach (string objectClass in objectClasses)
            {
                sb.AppendFormat("(objectClass={0})", objectClass);
            }
            if (!string.IsNullOrEmpty(value))
            {
                value = EscapeLdapFilterValue(value);
                sb.Insert(0, "(&");
                sb.Append(")(|");
                foreach (string field in fields)
                {
                    sb.AppendFormat("({0}={1})", field, value);
                }
                sb.Append(")");
            }
            sb.Append(")");
            return sb.ToString();
        }

        /// <summary>
        /// Returns all values from BerValue attribute as a list of string values.
        /// </summary>
        /// <param name="da">DirectoryAttribute reference.</param>
        /// <returns>List of string values.</returns>
        public static string[] GetDirectoryAttributeValue(DirectoryAttribute da)
        {
            List<string> values = new List<string>();
            foreach (object o in da)
            {
                byte[] berValue = o as byte[];
                if (berValue != null)
                {
                    values.Add(Encoding.UTF8.GetString(berValue));
                }
            }
            return values.ToArray();
        }

        /// <summary>
        /// Returns concatenated string value of all BerValue attributes.
        /// </summary>
        /// <param name="da">DirectoryAttribute reference.</param>
        /// <returns>Concatenated values string.</returns>
        public static string GetDirectoryAttributeValueConcat(DirectoryAttribute da)
        {
            string[] values = GetDirectoryAttributeValue(da);
            return string.Join(",", values);
        }

        /// <summary>
        /// Compares two contacts by whether they are groups.
        /// </summary>
        /// <param name="x">First contact.</param>
        /// <param name="y">Second contact.</param>
        /// <returns>Comparison result.</returns>
        public static int CompareAddressBookGroupContactByIsGroup(AddressBookGroupContact x, AddressBookGroupContact y)
        {
            int res = 0;
            if (x.isGroup == y.isGroup) res = 0;
            else if (x.isGroup && !y.isGroup) res = 1;
            else if (!x.isGroup && y.isGroup) res = -1;
            return res;
        }

        /// <summary>
        /// Compares two contacts by name. Name is case-insensitive.
        /// </summary>
        /// <param name="x">First contact.</param>
        /// <param name="y">Second contact.</param>
        /// <returns>Comparison result.</returns>
        public static int CompareAddressBookGroupContactByName(AddressBookGroupContact x, AddressBookGroupContact y)
        {
            if (x.fullname == null)
            {
                if (y.fullname == null) return 0;
                else return -1;
            }
            else
            {
                if (y.fullname == null) return 1;
                else
                {
                    return string.Compare(x.fullname, y.fullname, StringComparison.InvariantCultureIgnoreCase);
                }
            }
        }

        /// <summary>
        /// Compares two contacts by email. Email is case-insensitive.
        /// </summary>
        /// <param name="x">First contact.</param>
        /// <param name="y">Second contact.</param>
        /// <returns>Comparison result.</returns>
        public static int CompareAddressBookGroupContactByEmail(AddressBookGroupContact x, AddressBookGroupContact y)
        {
            if (x.email == null)
            {
                if (y.email == null) return 0;
                else return -1;
            }
            else
            {
                if (y.email == null) return 1;
                else
                {
                    return string.Compare(x.email, y.email, StringComparison.InvariantCultureIgnoreCase);
                }
            }
        }
    }
}
