/*
 * Stores address-book contacts and groups in an LDAP directory through
 * System.DirectoryServices.Protocols. Each AddressBookStorage operation becomes add, modify,
 * delete or one-level search requests under the configured base DN. Connect must run first: it
 * builds the single LdapConnection that every request goes through, and each public operation
 * throws while that connection is null. DNs pass through ReplaceWildcardsByAccount before being
 * sent, and user search text passes through PrepareLookFor and EscapeLdapFilterValue. Group
 * membership follows Group.Contacts.SearchInContact: either each contact entry holds a value
 * pointing at its group, or the group entry holds values pointing at its contacts, and the add,
 * remove and lookup helpers branch on that setting.
 */
using System;
using System.Net;
using System.Text;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using System.DirectoryServices.Protocols;


namespace WebMail
{
    /// <summary>
    /// Each instance is tied to one account and one sharing mode. The account supplies the wildcard
    /// values used in DNs and, for personal books, the fallback bind password.
    /// </summary>
    public class AddressBookLdapStorage : AddressBookStorage
    {
        #region | Private |

        /// <summary>
        /// Chooses the credentials Connect binds with. Global uses the configured bind DN and
        /// password as given, and Personal expands account wildcards in the DN. Any other value
        /// leaves the credentials null.
        /// </summary>
        AddressBookSharedType _sharedType = AddressBookSharedType.Global;
        /// <summary>
        /// Holds the connection, object class, attribute mapping and search settings. Every
        /// operation reads them and nothing here changes them.
        /// </summary>
        AddressBookLdapSettings _settings = null;
        /// <summary>
        /// Null until Connect succeeds and null again after Disconnect. IsConnected reports only
        /// whether this reference is set, not whether the server answers.
        /// </summary>
        LdapConnection _ldapConnection = null;

        #endregion // Private

        #region | Constructors & Destructor |

        /// <summary>
        /// Only stores the settings and sharing mode. No network work happens until Connect.
        /// </summary>
        public AddressBookLdapStorage(Account account, AddressBookLdapSettings settings, AddressBookSharedType sharedType)
            : base(account)
        {
            _settings = settings;
            _sharedType = sharedType;
        }

        #endregion

        #region | public |

        /// <summary>
        /// Builds the directory identifier and the connection object, but no request is sent here.
        /// Server or credential problems therefore only appear in later operations, which wrap them
        /// in WebMailLdapException.
        /// </summary>
        public override void Connect()
        {
            LdapDirectoryIdentifier id = null;

            try
            {
                // A malformed host or port from the settings surfaces as an ArgumentException from
                // the identifier constructor.
                id = new LdapDirectoryIdentifier(_settings.Ldap.Host, _settings.Ldap.Port);
            }
            catch (ArgumentException ex)
            {
                // Every failure path in this class logs first and then rethrows the error as
                // WebMailLdapException, so callers only need to catch that one type.
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }

            NetworkCredential ldapCredentials = null;
            // Global books bind with one shared directory account, taken from the settings exactly
            // as written.
            if (_sharedType == AddressBookSharedType.Global)
            {
                ldapCredentials = new NetworkCredential(_settings.Ldap.BindDn, _settings.Ldap.BindPassword);
            }
            else if (_sharedType == AddressBookSharedType.Personal)
            {
                // Personal books bind as the account. %e, %u and %d in the bind DN are replaced
                // from the account, and an empty configured password falls back to the account's
                // incoming mail password.
                ldapCredentials = new NetworkCredential(ReplaceWildcardsByAccount(_settings.Ldap.BindDn),
                    string.IsNullOrEmpty(_settings.Ldap.BindPassword) ? _account.MailIncomingPassword : _settings.Ldap.BindPassword);
            }

            try
            {
                // The authentication type comes from settings and is paired with whichever
                // credentials were chosen above, possibly null.
                _ldapConnection = new LdapConnection(id, ldapCredentials, _settings.Ldap.AuthenticationType);
                // Selects LDAP protocol version 3 for the session before any request is sent.
                _ldapConnection.SessionOptions.ProtocolVersion = 3;
            }
            catch (DirectoryOperationException ex)
            {
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }
            catch (LdapException ex)
            {
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }
        }

        public override bool IsConnected()
        {
            return _ldapConnection != null;
        }

        /// <summary>
        /// Does nothing when not connected. Afterwards every operation throws "not connected" until
        /// Connect runs again.
        /// </summary>
        public override void Disconnect()
        {
            if (_ldapConnection != null)
            {
                // Disposing releases the underlying connection. Clearing the field is what makes
                // IsConnected return false.
                _ldapConnection.Dispose();
                _ldapConnection = null;
            }
        }

        /// <summary>
        /// Adds the contact entry and then links it to each of its groups. Only
        /// AddressBookLdapContact instances are written; any other contact type is returned
        /// unchanged with no request sent. The same object is returned, now carrying the expanded
        /// DN.
        /// </summary>
        public override AddressBookContact CreateAddressBookContact(AddressBookContact contact)
        {
            if (IsConnected())
            {
                // The Writable setting gates every write operation in this class, and each one
                // throws the same read-only message when it is off.
                if (_settings.Ldap.Writable)
                {
                    AddressBookLdapContact ldapContact = contact as AddressBookLdapContact;
                    if (ldapContact != null)
                    {
                        // An empty StrID is filled from FullName before the DN is computed from
                        // the contact.
                        if (string.IsNullOrEmpty(ldapContact.StrID)) ldapContact.StrID = ldapContact.FullName;

                        // CreateAddRequest expands account wildcards in the DN and puts an
                        // objectclass attribute holding every configured contact create class
                        // ahead of the contact's own attributes.
                        AddRequest addRequest = CreateAddRequest(ldapContact.GetDistinguishedName(this), _settings.Contact.CreateClass,
                            ldapContact.GetLdapAttributesForCreate());

                        AddResponse addResponse = null;
                        try
                        {
                            // The as cast turns a response of any other type into null, which is
                            // reported below as an invalid response.
                            addResponse = _ldapConnection.SendRequest(addRequest) as AddResponse;
                            // Stores the wildcard-expanded DN on the contact so that later modify
                            // and group calls address the same entry. This runs as soon as
                            // SendRequest returns, before the result code is checked.
                            ldapContact.SetDistinguishedName(addRequest.DistinguishedName);
                        }
                        catch (DirectoryException ex)
                        {
                            Log.WriteException(ex);
                            throw new WebMailLdapException(ex);
                        }

                        if (addResponse != null)
                        {
                            // A non-success result code is reported with the server's code and
                            // error message in the exception text.
                            if (addResponse.ResultCode != ResultCode.Success)
                            {
                                throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}", addResponse.ResultCode, addResponse.ErrorMessage));
                            }
                        }
                        else
                        {
                            throw new WebMailLdapException("Invalid LDAP response.");
                        }

                        // Group links are written only after the entry exists, because both
                        // membership modes either modify the new entry or read its values. If one
                        // link fails, the contact stays created and the remaining groups are not
                        // processed.
                        foreach (AddressBookGroup group in contact.Groups)
                        {
                            AddContactsToGroup(group, new AddressBookContact[] { contact });
                        }
                    }
                }
                else
                {
                    // Reached when Writable is false; no request has been sent.
                    throw new WebMailLdapException("Storage openned in read-only mode.");
                }
            }
            else
            {
                // Every public operation starts with the same connection check and throws this
                // message when Connect has not run.
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return contact;
        }

        /// <summary>
        /// Converts the numeric group id with the invariant culture so the string overload sees the
        /// same digits in any locale.
        /// </summary>
        public override AddressBookGroupContact[] LoadAddressBookContactsGroups(int page, short sort_field, short sort_order,
            int id_group, string look_for, int look_for_type, bool auto_create)
        {
            return LoadAddressBookContactsGroups(page, sort_field, sort_order, id_group.ToString(CultureInfo.InvariantCulture), look_for, look_for_type, auto_create);
        }

        /// <summary>
        /// Returns one page of mixed contacts and groups. A single search fetches every matching
        /// entry; entries are mapped, sorted and optionally narrowed to one group's members before
        /// being cut to the page. Page boundaries therefore follow the requested sort, not server
        /// order.
        /// </summary>
        public override AddressBookGroupContact[] LoadAddressBookContactsGroups(int page, short sort_field, short sort_order,
            string group_uid, string look_for, int look_for_type, bool auto_create)
        {
            // The page size comes from the owning user's settings and drives the slicing at the
            // end of the method.
            int contactsPerPage = _account.UserOfAccount.Settings.ContactsPerPage;

            List<AddressBookGroupContact> retValue = null;
            if (IsConnected())
            {
                // Looking...
                look_for = PrepareLookFor(look_for, (LookForType)look_for_type);

                // The filter accepts either the contact or the group object classes, so one search
                // returns both kinds of entry.
                List<string> searchClasses = new List<string>(_settings.Contact.SearchClass);
                searchClasses.AddRange(_settings.Group.SearchClass);

                // objectClass is always requested, because it decides below whether an entry is a
                // contact or a group.
                List<string> properties = new List<string>();
                properties.Add("objectClass");
                // The StrID mappings for contacts and groups are read without a ContainsKey check,
                // unlike the optional names below, so both must be configured.
                string strIDName = _settings.Contact.Properties["StrID"];
                properties.Add(strIDName);

                string groupStrIDName = _settings.Group.Properties["StrID"];
                properties.Add(groupStrIDName);

                // Optional attribute names stay null when they are not mapped. Comparing an
                // attribute name with null never yields equality, so the matching tests below
                // never fire for them.
                string fullnameName = null;
                if (_settings.Contact.Properties.ContainsKey("FullName"))
                {
                    fullnameName = _settings.Contact.Properties["FullName"];
                    properties.Add(fullnameName);
                }

                string groupFullnameName = null;
                if (_settings.Group.Properties.ContainsKey("GroupName"))
                {
                    groupFullnameName = _settings.Group.Properties["GroupName"];
                    properties.Add(groupFullnameName);
                }

                string emailName = null;
                if (_settings.Contact.Properties.ContainsKey("HEmail"))
                {
                    emailName = _settings.Contact.Properties["HEmail"];
                    properties.Add(emailName);
                }
                string groupEmailName = null;
                if (_settings.Group.Properties.ContainsKey("Email"))
                {
                    groupEmailName = _settings.Group.Properties["Email"];
                    properties.Add(groupEmailName);
                }

                // Builds the filter from both class lists, the configured search fields and the
                // look-for text, which PrepareLookFor has already escaped.
                string searchFilter = AddressBookLdapHelper.CreateLdapSearchFilter(searchClasses.ToArray(), false, _settings.SearchFields.Fields, look_for);
                // Only the listed attributes are requested, so the response carries just the
                // fields the mapping loop reads.
                SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, searchFilter, properties.ToArray());
                SearchResponse searchResponse = null;

                List<SearchResultEntry> entries = null;

                bool usePagedSearch = false;
                if (usePagedSearch)
                {
                    // Use paged search
                    PageResultRequestControl pageRequestControl = new PageResultRequestControl(contactsPerPage);

                    searchRequest.Controls.Add(pageRequestControl);

                    PageResultResponseControl pageResponseControl = null;
                    int validPage = 0;
                    page = page < 1 ? 1 : page;
                    while (validPage < page)
                    {
                        validPage++;
                        
                        try
                        {
                            searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;

                            if (searchResponse.Controls.Length != 1 || (!(searchResponse.Controls[0] is PageResultResponseControl)))
                            {
                                break;
                            }

                            pageResponseControl = (PageResultResponseControl)searchResponse.Controls[0];
                            if (pageResponseControl.Cookie.Length == 0)
                            {
                                break;
                            }

                            pageRequestControl.Cookie = pageResponseControl.Cookie;                           
                        }
                        catch (DirectoryException ex)
                        {
                            Log.WriteException(ex);
                            throw new WebMailLdapException(ex);
                        }
                    }

                    if (searchResponse != null)
                    {
                        entries = new List<SearchResultEntry>();

                        foreach (SearchResultEntry entry in searchResponse.Entries)
                        {
                            entries.Add(entry);
                        }
                    }
                    else
                    {
                        throw new WebMailLdapException("Invalid LDAP response.");
                    }
                }
                else
                {
                    try
                    {
                        // Without paging, one request returns every matching entry at once.
                        searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
                    }
                    catch (DirectoryException ex)
                    {
                        Log.WriteException(ex);
                        throw new WebMailLdapException(ex);
                    }

                    if (searchResponse != null)
                    {
                        // Every entry is copied into the list; the page is cut only after sorting
                        // and group narrowing.
                        entries = new List<SearchResultEntry>();
                        // Manually generated pages, cut below once the list is sorted
                        for (int i = 0; i < searchResponse.Entries.Count; i++)
                        {
                            if (i >= searchResponse.Entries.Count)
                            {
                                break;
                            }

                            entries.Add(searchResponse.Entries[i]);
                        }
                    }
                    else
                    {
                        throw new WebMailLdapException("Invalid LDAP response.");
                    }
                }

                // Obtaining list
                if (entries != null)
                {
                    // Rows are built for every entry before any sorting or filtering.
                    retValue = new List<AddressBookGroupContact>();

                    foreach (SearchResultEntry entry in entries)
                    {
                        // id and groupId are captured separately because contacts and groups may
                        // use different identifier attributes. The kind decided later picks which
                        // one to keep.
                        AddressBookGroupContact groupContact = new AddressBookGroupContact();

                        string id = string.Empty;
                        string groupId = string.Empty;

                        // Attribute names are compared ignoring case, so a server returning a
                        // different capitalisation than requested still matches.
                        foreach (DictionaryEntry attribVal in entry.Attributes)
                        {
                            DirectoryAttribute attrib = attribVal.Value as DirectoryAttribute;

                            if (string.Compare(attrib.Name, strIDName, StringComparison.InvariantCultureIgnoreCase) == 0)
                            {
                                // The helper joins a multi-valued attribute into one string.
                                id = AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attrib);
                            }

                            if (string.Compare(attrib.Name, groupStrIDName, StringComparison.InvariantCultureIgnoreCase) == 0)
                            {
                                groupId = AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attrib);
                            }

                            if (string.Compare(attrib.Name, fullnameName, StringComparison.InvariantCultureIgnoreCase) == 0 ||
                                string.Compare(attrib.Name, groupFullnameName, StringComparison.InvariantCultureIgnoreCase) == 0)
                            {
                                // Contacts and groups share the fullname and email fields, so
                                // either the contact or the group attribute name can fill them.
                                groupContact.fullname = AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attrib);
                            }
                            if (string.Compare(attrib.Name, emailName, StringComparison.InvariantCultureIgnoreCase) == 0 ||
                                string.Compare(attrib.Name, groupEmailName, StringComparison.InvariantCultureIgnoreCase) == 0)
                            {
                                groupContact.email = AddressBookLdapHelper.GetDirectoryAttributeValueConcat(attrib);
                            }
                            // Each objectClass value is checked against the contact classes first,
                            // then the group classes, and the last value matching either list
                            // decides. For values [top, person, groupOfNames], with person a
                            // contact class and groupOfNames a group class, isGroup ends true. An
                            // entry matching neither list keeps the default isGroup value.
                            if (string.Compare(attrib.Name, "objectClass", StringComparison.InvariantCultureIgnoreCase) == 0)
                            {
                                string[] objectClasses = AddressBookLdapHelper.GetDirectoryAttributeValue(attrib);
                                foreach (string objectClass in objectClasses)
                                {
                                    if (Array.Exists(_settings.Contact.SearchClass, delegate(string str) { return string.Compare(str, objectClass, StringComparison.InvariantCultureIgnoreCase) == 0; }))
                                    {
                                        groupContact.isGroup = false;
                                    }
                                    else if (Array.Exists(_settings.Group.SearchClass, delegate(string str) { return string.Compare(str, objectClass, StringComparison.InvariantCultureIgnoreCase) == 0; }))
                                    {
                                        groupContact.isGroup = true;
                                    }
                                }
                            }
                        }

                        // The row id comes from the identifier attribute that fits the decided
                        // kind; the other captured value is discarded.
                        if (groupContact.isGroup) groupContact.id = groupId;
                        else groupContact.id = id;

                        retValue.Add(groupContact);
                    }

                    // An unrecognised sort field leaves the rows in server order, and the
                    // descending flag below still reverses them.
                    switch (sort_field)
                    {
                        case (short)AddressBookGroupsSortField.Type:
                            retValue.Sort(AddressBookLdapHelper.CompareAddressBookGroupContactByIsGroup);
                            break;
                        case (short)AddressBookGroupsSortField.Name:
                            retValue.Sort(AddressBookLdapHelper.CompareAddressBookGroupContactByName);
                            break;
                        case (short)AddressBookGroupsSortField.Email:
                            retValue.Sort(AddressBookLdapHelper.CompareAddressBookGroupContactByEmail);
                            break;
                    }
                    // Descending order is produced by reversing the ascending sort, so rows with
                    // equal keys also swap their relative order.
                    if (sort_order == (short)AddressBookSortOrder.Descending)
                    {
                        retValue.Reverse();
                    }

                    // With a group id, only that group's members remain. All group rows are
                    // dropped, and a contact row stays only if its id matches the StrID of a
                    // contact the group loaded. If no group has that id, no narrowing happens.
                    if (!string.IsNullOrEmpty(group_uid))
                    {
                        // Loads the group together with its contacts, costing one more search on
                        // top of the listing.
                        AddressBookLdapGroup group = GetAddressBookGroup(group_uid) as AddressBookLdapGroup;
                        if (group != null)
                        {
                            for (int i = 0; i < retValue.Count; i++)
                            {
                                int foundIndex = -1;
                                AddressBookGroupContact groupContact = retValue[i];

                                if (groupContact.isGroup)
                                {
                                    // Removing at i and stepping i back keeps the loop on the
                                    // element that just moved into position i.
                                    retValue.RemoveAt(i);
                                    i--;
                                    continue;
                                }

                                // This comparison is exact and case-sensitive.
                                foundIndex = Array.FindIndex(group.Contacts, delegate(AddressBookContact contact)
                                {
                                    return contact.StrID == groupContact.id;
                                });

                                // A contact that is not among the group's loaded contacts is
                                // removed the same way as a group row.
                                if (foundIndex < 0)
                                {
                                    retValue.RemoveAt(i);
                                    i--;
                                }
                            }
                        }
                    }

                    if (!usePagedSearch)
                    {
                        // Cuts the page after sorting and narrowing. With 25 rows and 10 per page,
                        // page 3 gives first = 20 and takes min(10, 5) = 5 rows; page 5 gives
                        // first = min(40, 25) = 25 and an empty page. The start is clamped only
                        // from above, so page is expected to be at least 1.
                        int first = Math.Min((page - 1) * contactsPerPage, retValue.Count);
                        retValue = retValue.GetRange(first, Math.Min(contactsPerPage, retValue.Count - first));
                    }
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return retValue != null ? retValue.ToArray() : null;
        }

        /// <summary>
        /// Converts the numeric id with the invariant culture and delegates to the string overload,
        /// which searches the attribute mapped to StrID.
        /// </summary>
        public override AddressBookContact GetAddressBookContact(long id_addr)
        {
            return GetAddressBookContact(id_addr.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Finds a contact whose attribute mapped to HEmail equals the given text.
        /// CreateSearchRequest escapes the value. Only the first matching entry is used, and null
        /// is returned when nothing matches.
        /// </summary>
        public override AddressBookContact GetAddressBookContactByEmail(string email)
        {
            AddressBookLdapContact ldapContact = null;
            if (IsConnected())
            {
                Dictionary<string, string> namesValues = new Dictionary<string, string>();
                // The helper turns the property name into the configured LDAP attribute name,
                // which becomes the filter's attribute.
                namesValues.Add(AddressBookLdapHelper.GetLdapAttributeNameByProperty("HEmail", _settings, AddressBookLdapEntryType.Contact), email);

                SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, _settings.Contact.SearchClass, namesValues);
                SearchResponse searchResponse = null;
                try
                {
                    searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
                }
                catch (DirectoryException ex)
                {
                    Log.WriteException(ex);
                    throw new WebMailLdapException(ex);
                }

                if (searchResponse != null)
                {
                    // An empty result is not an error; the method falls through and returns null.
                    if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                    {
                        // Init fills the contact from the entry and receives this storage, so it
                        // can use the storage's helpers.
                        ldapContact = new AddressBookLdapContact(_settings);
                        ldapContact.Init(searchResponse.Entries[0], this);

                        return ldapContact;
                    }
                }
                else
                {
                    // Only a response of an unexpected type is an error here; zero entries is not.
                    throw new WebMailLdapException("Invalid LDAP response.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return ldapContact;
        }

        /// <summary>
        /// Deletes each LDAP contact and then each LDAP group, one request per entry. Null arrays
        /// and items of other types are skipped. The first failure throws and stops the loops, and
        /// entries deleted before it stay deleted.
        /// </summary>
        public override void DeleteAddressBookContactsGroups(AddressBookContact[] contacts, AddressBookGroup[] groups)
        {
            if (IsConnected())
            {
                if (_settings.Ldap.Writable)
                {
                    if (contacts != null)
                    {
                        foreach (AddressBookContact contact in contacts)
                        {
                            AddressBookLdapContact ldapContact = contact as AddressBookLdapContact;
                            if (ldapContact != null)
                            {
                                DeleteResponse delResponse = null;
                                // A fresh request per entry carries only that entry's DN, taken
                                // from the object itself.
                                DeleteRequest delRequest = new DeleteRequest();

                                delRequest.DistinguishedName = ldapContact.GetDistinguishedName(this);
                                try
                                {
                                    delResponse = _ldapConnection.SendRequest(delRequest) as DeleteResponse;
                                }
                                catch (DirectoryException ex)
                                {
                                    Log.WriteException(ex);
                                    throw new WebMailLdapException(ex);
                                }

                                if (delResponse != null)
                                {
                                    if (delResponse.ResultCode != ResultCode.Success)
                                    {
                                        throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}", delResponse.ResultCode, delResponse.ErrorMessage));
                                    }
                                }
                                else
                                {
                                    throw new WebMailLdapException("Invalid LDAP response.");
                                }
                            }
                        }
                    }

                    // Groups are processed after every contact, so a failing contact delete means
                    // no group is touched.
                    if (groups != null)
                    {
                        foreach (AddressBookGroup group in groups)
                        {
                            AddressBookLdapGroup ldapGroup = group as AddressBookLdapGroup;
                            if (ldapGroup != null)
                            {
                                DeleteResponse delResponse = null;
                                DeleteRequest delRequest = new DeleteRequest();

                                delRequest.DistinguishedName = ldapGroup.GetDistinguishedName(this);
                                try
                                {
                                    delResponse = _ldapConnection.SendRequest(delRequest) as DeleteResponse;
                                }
                                catch (DirectoryException ex)
                                {
                                    Log.WriteException(ex);
                                    throw new WebMailLdapException(ex);
                                }

                                if (delResponse != null)
                                {
                                    if (delResponse.ResultCode != ResultCode.Success)
                                    {
                                        throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}", delResponse.ResultCode, delResponse.ErrorMessage));
                                    }
                                }
                                else
                                {
                                    throw new WebMailLdapException("Invalid LDAP response.");
                                }
                            }
                        }
                    }
                }
                else
                {
                    throw new WebMailLdapException("Storage openned in read-only mode.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }
        }

        /// <summary>
        /// Writes the changed attributes, then rebuilds group membership from scratch: the contact
        /// is removed from every group and re-added to each group in its Groups list. Each element
        /// of Groups must be an AddressBookLdapGroup, since the foreach casts it.
        /// </summary>
        public override void UpdateAddressBookContact(AddressBookContact contact)
        {
            if (IsConnected())
            {
                if (_settings.Ldap.Writable)
                {
                    AddressBookLdapContact ldapContact = contact as AddressBookLdapContact;
                    if (ldapContact != null)
                    {
                        // The contact itself decides which attribute modifications to send.
                        DirectoryAttributeModification[] ldapAttributes = ldapContact.GetLdapAttributesForModify();

                        ModifyRequest modifyRequest = new ModifyRequest();
                        ModifyResponse modifyResponse = null;

                        // The DN identifies the existing entry; only its attributes change, not
                        // its name.
                        modifyRequest.DistinguishedName = ldapContact.GetDistinguishedName(this);
                        modifyRequest.Modifications.AddRange(ldapAttributes);

                        try
                        {
                            modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                        }
                        catch (DirectoryException ex)
                        {
                            Log.WriteException(ex);
                            throw new WebMailLdapException(ex);
                        }

                        if (modifyResponse != null)
                        {
                            if (modifyResponse.ResultCode != ResultCode.Success)
                            {
                                throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                                    modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                            }
                        }
                        else
                        {
                            throw new WebMailLdapException("Invalid LDAP response.");
                        }

                        // Clearing every link before re-adding means groups dropped from the
                        // contact's list end up without it. If a re-add then fails, the contact
                        // belongs to fewer groups than requested.
                        RemoveContactFromAllGroups(ldapContact);

                        foreach (AddressBookLdapGroup group in ldapContact.Groups)
                        {
                            AddContactsToGroup(group, new AddressBookContact[] { ldapContact });
                        }
                    }
                }
                else
                {
                    throw new WebMailLdapException("Storage openned in read-only mode.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }
        }

        /// <summary>
        /// Links contacts to a group using the configured membership model. A non-LDAP group or a
        /// null or empty contact array does nothing. Every contact must be an
        /// AddressBookLdapContact, because both loops cast each element.
        /// </summary>
        public override void AddContactsToGroup(AddressBookGroup group, AddressBookContact[] contacts)
        {
            if (IsConnected())
            {
                if (_settings.Ldap.Writable)
                {
                    AddressBookLdapGroup ldapGroup = group as AddressBookLdapGroup;
                    if (ldapGroup != null)
                    {
                        if (contacts != null && contacts.Length > 0)
                        {
                            // Contact-side membership: each contact gets one modify that adds the
                            // group's SearchBy value to the contact's SearchValue attribute.
                            if (_settings.Group.Contacts.SearchInContact)
                            {
                                // Re-reads the group by StrID without members so the value comes
                                // from the stored entry. If no group has that StrID, nothing is
                                // written.
                                AddressBookLdapGroup existingLdapGroup = GetGroup(group.StrID, false);
                                if (existingLdapGroup != null)
                                {
                                    // One request per contact, so a failure stops the loop and the
                                    // contacts linked before it stay linked.
                                    foreach (AddressBookLdapContact ldapContact in contacts)
                                    {
                                        DirectoryAttributeModification attrib = new DirectoryAttributeModification();
                                        attrib.Operation = DirectoryAttributeOperation.Add;
                                        attrib.Name = _settings.Group.Contacts.SearchValue;

                                        // The group's SearchBy value is what a contact stores to
                                        // point at the group; GetGroupContacts later matches on
                                        // it.
                                        attrib.Add(existingLdapGroup.GetLdapAttributeValue(_settings.Group.Contacts.SearchBy));

                                        ModifyResponse modifyResponse = null;
                                        ModifyRequest modifyRequest = new ModifyRequest();

                                        // Here the modify targets the contact entry, not the
                                        // group.
                                        modifyRequest.DistinguishedName = ldapContact.GetDistinguishedName(this);
                                        modifyRequest.Modifications.AddRange(new DirectoryAttributeModification[] { attrib });

                                        try
                                        {
                                            modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                                        }
                                        catch (DirectoryException ex)
                                        {
                                            Log.WriteException(ex);
                                            throw new WebMailLdapException(ex);
                                        }

                                        if (modifyResponse != null)
                                        {
                                            if (modifyResponse.ResultCode != ResultCode.Success)
                                            {
                                                throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                                                    modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                                            }
                                        }
                                        else
                                        {
                                            throw new WebMailLdapException("Invalid LDAP response.");
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Group-side membership: a single modify adds one value per
                                // contact to the group's SearchValue attribute.
                                DirectoryAttributeModification attrib = new DirectoryAttributeModification();
                                attrib.Operation = DirectoryAttributeOperation.Add;
                                attrib.Name = _settings.Group.Contacts.SearchValue;

                         
                                // SearchBy names a contact LDAP attribute; it is mapped back to a
                                // contact property name, and that property's value is added.
                                string contactPropertyName = _settings.Group.Contacts.SearchBy;
                                foreach (AddressBookLdapContact ldapContact in contacts)
                                {
                                    // The mapping does not depend on the contact, so every
                                    // iteration computes the same property name.
                                    string groupPropertyName = AddressBookLdapHelper.GetPropertyNameByLdapAttribute(contactPropertyName, _settings, AddressBookLdapEntryType.Contact);
                                    {
                                        if (groupPropertyName != null)
                                        {
                                            string groupPropertyValue = AddressBookLdapHelper.GetContactPropertyValueAsString(ldapContact, groupPropertyName);
                                            // A contact without a value for that property
                                            // contributes nothing to the request.
                                            if (groupPropertyValue != null)
                                            {
                                                attrib.Add(groupPropertyValue);
                                            }
                                        }
                                    }
                                }

                                ModifyResponse modifyResponse = null;
                                ModifyRequest modifyRequest = new ModifyRequest();

                                // All collected values go to the group entry in one modify
                                // request, which LDAP applies as a whole or not at all.
                                modifyRequest.DistinguishedName = ldapGroup.GetDistinguishedName(this);
                                modifyRequest.Modifications.AddRange(new DirectoryAttributeModification[] { attrib });

                                try
                                {
                                    modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                                }
                                catch (DirectoryException ex)
                                {
                                    Log.WriteException(ex);
                                    throw new WebMailLdapException(ex);
                                }

                                if (modifyResponse != null)
                                {
                                    if (modifyResponse.ResultCode != ResultCode.Success)
                                    {
                                        throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                                            modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                                    }
                                }
                                else
                                {
                                    throw new WebMailLdapException("Invalid LDAP response.");
                                }
                            }
                        }
                    }
                }
                else
                {
                    throw new WebMailLdapException("Storage openned in read-only mode.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }
        }

        /// <summary>
        /// Adds the group entry with the configured group create classes. An empty StrID is first
        /// filled from GroupName. Members are not written here, and non-LDAP groups are returned
        /// without any request.
        /// </summary>
        public override AddressBookGroup CreateAddressBookGroup(AddressBookGroup group)
        {
            if (IsConnected())
            {
                if (_settings.Ldap.Writable)
                {
                    AddressBookLdapGroup ldapGroup = group as AddressBookLdapGroup;
                    if (ldapGroup != null)
                    {
                        if (string.IsNullOrEmpty(ldapGroup.StrID)) ldapGroup.StrID = ldapGroup.GroupName;

                        // As with contacts, the DN is wildcard-expanded and the objectclass
                        // attribute goes first.
                        AddRequest addRequest = CreateAddRequest(ldapGroup.GetDistinguishedName(this), _settings.Group.CreateClass,
                            ldapGroup.GetLdapAttributesForCreate());

                        AddResponse addResponse = null;
                        try
                        {
                            addResponse = _ldapConnection.SendRequest(addRequest) as AddResponse;
                            // Stores the expanded DN on the group for later modify and membership
                            // calls, before the result code is checked.
                            ldapGroup.SetDistinguishedName(addRequest.DistinguishedName);
                        }
                        catch (DirectoryException ex)
                        {
                            Log.WriteException(ex);
                            throw new WebMailLdapException(ex);
                        }

                        if (addResponse != null)
                        {
                            if (addResponse.ResultCode != ResultCode.Success)
                            {
                                throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}", addResponse.ResultCode, addResponse.ErrorMessage));
                            }
                        }
                        else
                        {
                            throw new WebMailLdapException("Invalid LDAP response.");
                        }
                    }
                }
                else
                {
                    throw new WebMailLdapException("Storage openned in read-only mode.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return group;
        }

        /// <summary>
        /// Invariant-culture conversion keeps the id digits the same in any locale before the
        /// string lookup.
        /// </summary>
        public override AddressBookGroup GetAddressBookGroup(int id_group)
        {
            return GetAddressBookGroup(id_group.ToString(CultureInfo.InvariantCulture));
        }
        
        /// <summary>
        /// Lists every group directly under the base DN that matches all group classes, without
        /// loading members. No matches gives an empty array, not null.
        /// </summary>
        public override AddressBookGroup[] GetAddressBookGroups()
        {
            List<AddressBookGroup> groups = new List<AddressBookGroup>();

            if (IsConnected())
            {
                // With no name/value pairs, the filter is only the AND of the group object
                // classes.
                SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, _settings.Group.SearchClass, null);
                SearchResponse searchResponse = null;
                try
                {
                    searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
                }
                catch (DirectoryException ex)
                {
                    Log.WriteException(ex);
                    throw new WebMailLdapException(ex);
                }

                if (searchResponse != null)
                {
                    if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                    {
                        foreach (SearchResultEntry entry in searchResponse.Entries)
                        {
                            AddressBookLdapGroup ldapGroup = new AddressBookLdapGroup(_settings);
                            // false skips loading members, so listing groups costs a single
                            // search.
                            ldapGroup.Init(entry, this, false);

                            groups.Add(ldapGroup);
                        }
                    }
                }
                else
                {
                    throw new WebMailLdapException("Invalid LDAP response.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return groups.ToArray();
        }

        /// <summary>
        /// Counts contacts matching the prepared search text. Only contact classes are in the
        /// filter, so groups are not counted. The count is the number of entries the server returns
        /// in one response.
        /// </summary>
        public override int GetAddressBookContactsCount(string look_for, int look_for_type, short sort_field, bool auto_create)
        {
            int count = 0;

            if (IsConnected())
            {
                look_for = PrepareLookFor(look_for, (LookForType)look_for_type);

                // Looking...
                string searchFilter = AddressBookLdapHelper.CreateLdapSearchFilter(_settings.Contact.SearchClass, true, _settings.SearchFields.Fields, look_for);

                // Falls back to cn when no StrID mapping exists. The attribute only has to be
                // named in the request, since just the entries are counted.
                string strIDName = "cn";
                if (_settings.Contact.Properties.ContainsKey("StrID"))
                {
                    strIDName = _settings.Contact.Properties["StrID"];
                }
                SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, searchFilter, new string[] { strIDName });

                // TypesOnly asks the server for attribute names without values, which keeps the
                // response small when only the entry count matters.
                searchRequest.TypesOnly = true;
                SearchResponse searchResponse = null;
                try
                {
                    searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
                }
                catch (DirectoryException ex)
                {
                    Log.WriteException(ex);
                    throw new WebMailLdapException(ex);
                }

                if (searchResponse != null)
                {
                    if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                    {
                        // Zero entries leave the count at 0, and a response of an unexpected type
                        // throws instead.
                        count = searchResponse.Entries.Count;
                    }
                }
                else
                {
                    throw new WebMailLdapException("Invalid LDAP response.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return count;
        }

        /// <summary>
        /// Counts groups the same way contacts are counted, over the group classes and the group
        /// StrID mapping.
        /// </summary>
        public override int GetAddressBookGroupsCount(string look_for, int look_for_type)
        {
            int count = 0;

            if (IsConnected())
            {
                look_for = PrepareLookFor(look_for, (LookForType)look_for_type);

                // Looking...
                string searchFilter = AddressBookLdapHelper.CreateLdapSearchFilter(_settings.Group.SearchClass, true, _settings.SearchFields.Fields, look_for);

                // Falls back to cn when groups have no StrID mapping.
                string strIDName = "cn";
                if (_settings.Group.Properties.ContainsKey("StrID"))
                {
                    strIDName = _settings.Group.Properties["StrID"];
                }
                SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, searchFilter, new string[] { strIDName });

                searchRequest.TypesOnly = true;
                SearchResponse searchResponse = null;
                try
                {
                    searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
                }
                catch (DirectoryException ex)
                {
                    Log.WriteException(ex);
                    throw new WebMailLdapException(ex);
                }

                if (searchResponse != null)
                {
                    if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                    {
                        count = searchResponse.Entries.Count;
                    }
                }
                else
                {
                    throw new WebMailLdapException("Invalid LDAP response.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }

            return count;
        }

        /// <summary>
        /// Writes the group's attributes, then reconciles membership. Stored members missing from
        /// the group's Contacts list are removed, and each entry in NewContacts is created as a
        /// contact linked to this group. Entries in Contacts that are not already linked are not
        /// added here.
        /// </summary>
        public override void UpdateAddressBookGroup(AddressBookGroup group)
        {
            if (IsConnected())
            {
                if (_settings.Ldap.Writable)
                {
                    AddressBookLdapGroup ldapGroup = group as AddressBookLdapGroup;
                    if (ldapGroup != null)
                    {
                        ModifyResponse modifyResponse = null;
                        ModifyRequest modifyRequest = new ModifyRequest();

                        modifyRequest.DistinguishedName = ldapGroup.GetDistinguishedName(this);
                        // The group decides which attribute modifications are sent.
                        modifyRequest.Modifications.AddRange(ldapGroup.GetLdapAttributesForModify());

                        try
                        {
                            modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                        }
                        catch (DirectoryException ex)
                        {
                            Log.WriteException(ex);
                            throw new WebMailLdapException(ex);
                        }

                        if (modifyResponse != null)
                        {
                            if (modifyResponse.ResultCode != ResultCode.Success)
                            {
                                throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                                    modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                            }
                        }
                        else
                        {
                            throw new WebMailLdapException("Invalid LDAP response.");
                        }

                        // Reads the stored group without members, so its SearchBy value can be
                        // used to find the current members.
                        AddressBookLdapGroup existingGroup = GetGroup(group.StrID, false);
                        if (existingGroup != null)
                        {
                            List<AddressBookLdapContact> deleteContacts = new List<AddressBookLdapContact>();
                            // GetGroupContacts finds members through contact-side values. It
                            // returns null when none exist, which leaves nothing to delete.
                            AddressBookLdapContact[] existingContacts = GetGroupContacts(existingGroup);
                            if (existingContacts != null)
                            {
                                foreach (AddressBookLdapContact existingContact in existingContacts)
                                {
                                    // An existing member is kept if any contact in the group's
                                    // list has the same StrID, ignoring case.
                                    if (!Array.Exists(ldapGroup.Contacts, delegate(AddressBookContact contact)
                                    {
                                        return string.Compare(existingContact.StrID, contact.StrID, StringComparison.InvariantCultureIgnoreCase) == 0;
                                    }))
                                    {
                                        deleteContacts.Add(existingContact);
                                    }
                                }
                            }
                            // An empty array makes RemoveContactsFromGroup send nothing in either
                            // membership mode.
                            RemoveContactsFromGroup(existingGroup, deleteContacts.ToArray());
                        }

                        // Setting Groups to just this group lets CreateAddressBookContact link
                        // each new contact through AddContactsToGroup once its entry exists. Each
                        // NewContacts element must be an AddressBookLdapContact for the foreach
                        // cast.
                        foreach (AddressBookLdapContact contact in ldapGroup.NewContacts)
                        {
                            contact.Groups = new AddressBookGroup[] { group };
                            CreateAddressBookContact(contact);
                        }
                    }
                }
                else
                {
                    throw new WebMailLdapException("Storage openned in read-only mode.");
                }
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }
        }

        /// <summary>
        /// Loads the group with its contacts, or returns null when no group has that StrID.
        /// </summary>
        public override AddressBookGroup GetAddressBookGroup(string group_uid)
        {
            if (IsConnected())
            {
                return GetGroup(group_uid, true);
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }
        }

        /// <summary>
        /// Looks the contact up by the attribute mapped to StrID, or returns null when none
        /// matches.
        /// </summary>
        public override AddressBookContact GetAddressBookContact(string str_id)
        {
            if (IsConnected())
            {
                return GetContact(str_id, true);
            }
            else
            {
                throw new WebMailLdapException("LDAP storage is not connected.");
            }
        }

        #endregion

        #region | internal |

        /// <summary>
        /// Expands %e to the account email, %u to the account-name part of that email and %d to the
        /// account's domain name. Each placeholder is replaced wherever it occurs, in that order. A
        /// null or empty source gives an empty string.
        /// </summary>
        internal string ReplaceWildcardsByAccount(string source)
        {
            StringBuilder retValue = new StringBuilder(source);
            if (!string.IsNullOrEmpty(source))
            {
                retValue.Replace("%e", _account.Email);
                retValue.Replace("%u", MailBee.Mime.EmailAddress.GetAccountNameFromEmail(_account.Email));
                retValue.Replace("%d", _account.DomainName);
                return retValue.ToString();
            }

            return string.Empty;
        }

        /// <summary>
        /// Builds an AND filter of every object class plus one equality term per name/value pair;
        /// values are escaped and class names are used as given. For classes person and
        /// inetOrgPerson and value a*b on cn, the filter is
        /// (&amp;(objectClass=person)(objectClass=inetOrgPerson)(cn=a\2ab)). The one-level scope
        /// searches only direct children of the expanded base DN.
        /// </summary>
        internal SearchRequest CreateSearchRequest(string dn, string[] searchClasses, Dictionary<string, string> namesValues)
        {
            SearchRequest searchRequest = new SearchRequest();
            searchRequest.DistinguishedName = ReplaceWildcardsByAccount(dn);

            StringBuilder filterBuilder = new StringBuilder();
            if (searchClasses != null)
            {
                foreach (string searchClass in searchClasses)
                {
                    filterBuilder.AppendFormat("(objectClass={0})", searchClass);
                }
            }
            if (namesValues != null)
            {
                foreach (KeyValuePair<string, string> nameValue in namesValues)
                {
                    filterBuilder.AppendFormat("({0}={1})", nameValue.Key, EscapeLdapFilterValue(nameValue.Value));
                }
            }
            searchRequest.Filter = string.Format("(&{0})", filterBuilder.ToString());
            searchRequest.Scope = SearchScope.OneLevel;

            return searchRequest;
        }

        /// <summary>
        /// Uses a ready-made filter unchanged, so callers must already have escaped any user text
        /// in it. With no attribute list, the request names no attributes, which in LDAP asks for
        /// all user attributes.
        /// </summary>
        internal SearchRequest CreateSearchRequest(string dn, string searchFilter, string[] attributes)
        {
            SearchRequest searchRequest = new SearchRequest();

            searchRequest.DistinguishedName = ReplaceWildcardsByAccount(dn);
            searchRequest.Filter = searchFilter;
            searchRequest.Scope = SearchScope.OneLevel;

            if (attributes != null && attributes.Length > 0)
            {
                searchRequest.Attributes.AddRange(attributes);
            }

            return searchRequest;
        }

        /// <summary>
        /// Puts an objectclass attribute holding every create class first, then the entry's own
        /// attributes, on the wildcard-expanded DN.
        /// </summary>
        internal AddRequest CreateAddRequest(string dn, string[] createClasses, DirectoryAttribute[] ldapAttributes)
        {
            AddRequest addRequest = new AddRequest();

            addRequest.DistinguishedName = ReplaceWildcardsByAccount(dn);

            DirectoryAttribute dirAttr = new DirectoryAttribute("objectclass", createClasses);
            addRequest.Attributes.Add(dirAttr);
            addRequest.Attributes.AddRange(ldapAttributes);

            return addRequest;
        }

        /// <summary>
        /// Turns user search text into a filter value. With wildcard search off every asterisk is
        /// removed; the text is then split on asterisks and each piece escaped, so the remaining
        /// asterisks stay wildcards. Start appends an asterisk and Sub wraps the text in them. For
        /// jo(n with Sub and wildcards allowed, the result is *jo\28n*.
        /// </summary>
        private string PrepareLookFor(string lookFor, LookForType lookForType)
        {
            StringBuilder retValue = new StringBuilder(lookFor);
            if (!_settings.SearchFields.WildcardSearch)
            {
                retValue.Replace("*", "");
            }

            // Splitting before escaping keeps the user's own asterisks from being escaped to \2a.
            string[] parts = retValue.ToString().Split('*');
            for (int i = 0; i < parts.Length; i++)
            {
                parts[i] = EscapeLdapFilterValue(parts[i]);
            }
            retValue = new StringBuilder(string.Join("*", parts));

            // Empty text gets no added asterisks, so an empty search never becomes a lone wildcard
            // value.
            if (retValue.Length > 0)
            {
                if (lookForType == LookForType.Start)
                {
                    retValue.Append('*');
                }
                else if (lookForType == LookForType.Sub)
                {
                    retValue.Insert(0, '*');
                    retValue.Append('*');
                }
            }

            return retValue.ToString();
        }

        /// <summary>
        /// Escapes backslash, asterisk, both parentheses and NUL as a backslash followed by two hex
        /// digits, so a*b becomes a\2ab. Other characters pass through, and null or empty input is
        /// returned as is.
        /// </summary>
        private static string EscapeLdapFilterValue(string value)
        {
            if (string.IsNullOrEmpty(value)) return value;

            StringBuilder escaped = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                switch (c)
                {
                    case '\\': escaped.Append("\\5c"); break;
                    case '*': escaped.Append("\\2a"); break;
                    case '(': escaped.Append("\\28"); break;
                    case ')': escaped.Append("\\29"); break;
                    case '\0': escaped.Append("\\00"); break;
                    default: escaped.Append(c); break;
                }
            }

            return escaped.ToString();
        }

        /// <summary>
        /// Reverses the links made by AddContactsToGroup using Delete operations. In contact-side
        /// mode each contact loses the group's SearchBy value from its SearchValue attribute, one
        /// request each. In group-side mode one request removes every contact's value from the
        /// group. An empty array sends nothing, and contacts must not be null.
        /// </summary>
        internal void RemoveContactsFromGroup(AddressBookLdapGroup group, AddressBookLdapContact[] contacts)
        {
            if (_settings.Group.Contacts.SearchInContact)
            {
                foreach (AddressBookLdapContact contact in contacts)
                {
                    DirectoryAttributeModification attrib = new DirectoryAttributeModification();
                    attrib.Name = _settings.Group.Contacts.SearchValue;
                    attrib.Operation = DirectoryAttributeOperation.Delete;

                    // The group's stored SearchBy value identifies which value is dropped from the
                    // contact.
                    attrib.Add(group.GetLdapAttributeValue(_settings.Group.Contacts.SearchBy));

                    ModifyRequest modifyRequest = new ModifyRequest();
                    ModifyResponse modifyResponse = null;

                    // Each request targets the contact entry, and the loop stops at the first
                    // failure.
                    modifyRequest.DistinguishedName = contact.GetDistinguishedName(this);
                    modifyRequest.Modifications.Add(attrib);

                    try
                    {
                        modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                    }
                    catch (DirectoryException ex)
                    {
                        Log.WriteException(ex);
                        throw new WebMailLdapException(ex);
                    }

                    if (modifyResponse != null)
                    {
                        if (modifyResponse.ResultCode != ResultCode.Success)
                        {
                            throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                                modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                        }
                    }
                    else
                    {
                        throw new WebMailLdapException("Invalid LDAP response.");
                    }
                }
            }
            else if (contacts.Length > 0)
            {
                // The Delete values are built exactly as AddContactsToGroup builds its Add values,
                // so the same strings are removed.
                DirectoryAttributeModification attrib = new DirectoryAttributeModification();
                attrib.Operation = DirectoryAttributeOperation.Delete;
                attrib.Name = _settings.Group.Contacts.SearchValue;

                string contactPropertyName = _settings.Group.Contacts.SearchBy;
                foreach (AddressBookLdapContact ldapContact in contacts)
                {
                    string groupPropertyName = AddressBookLdapHelper.GetPropertyNameByLdapAttribute(contactPropertyName, _settings, AddressBookLdapEntryType.Contact);
                    {
                        if (groupPropertyName != null)
                        {
                            string groupPropertyValue = AddressBookLdapHelper.GetContactPropertyValueAsString(ldapContact, groupPropertyName);
                            if (groupPropertyValue != null)
                            {
                                attrib.Add(groupPropertyValue);
                            }
                        }
                    }
                }

                ModifyResponse modifyResponse = null;
                ModifyRequest modifyRequest = new ModifyRequest();

                // One modify on the group removes all the collected values together.
                modifyRequest.DistinguishedName = group.GetDistinguishedName(this);
                modifyRequest.Modifications.AddRange(new DirectoryAttributeModification[] { attrib });

                try
                {
                    modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                }
                catch (DirectoryException ex)
                {
                    throw new WebMailLdapException(ex);
                }

                if (modifyResponse != null)
                {
                    if (modifyResponse.ResultCode != ResultCode.Success)
                    {
                        throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                            modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                    }
                }
                else
                {
                    throw new WebMailLdapException("Invalid LDAP response.");
                }
            }
        }

        /// <summary>
        /// Unlinks a contact from every group. In contact-side mode one modify replaces the
        /// membership attribute with no values. In group-side mode each group holding the contact
        /// is loaded with members, its list is rebuilt without the contact, and
        /// UpdateAddressBookGroup removes the missing member.
        /// </summary>
        internal void RemoveContactFromAllGroups(AddressBookLdapContact contact)
        {
            if (_settings.Group.Contacts.SearchInContact)
            {
                DirectoryAttributeModification attrib = new DirectoryAttributeModification();
                attrib.Name = _settings.Group.Contacts.SearchValue;
                attrib.Operation = DirectoryAttributeOperation.Replace;
                // A Replace with an empty value list removes the attribute from the entry,
                // dropping every membership at once.
                attrib.Clear();

                ModifyRequest modifyRequest = new ModifyRequest();
                ModifyResponse modifyResponse = null;

                modifyRequest.DistinguishedName = contact.GetDistinguishedName(this);
                modifyRequest.Modifications.Add(attrib);

                try
                {
                    modifyResponse = _ldapConnection.SendRequest(modifyRequest) as ModifyResponse;
                }
                catch (DirectoryException ex)
                {
                    Log.WriteException(ex);
                    throw new WebMailLdapException(ex);
                }

                if (modifyResponse != null)
                {
                    if (modifyResponse.ResultCode != ResultCode.Success)
                    {
                        throw new WebMailLdapException(string.Format("Code: {0}; Error message: {1}",
                            modifyResponse.ResultCode, modifyResponse.ErrorMessage));
                    }
                }
                else
                {
                    throw new WebMailLdapException("Invalid LDAP response.");
                }
            }
            else
            {
                // GetContactGroups returns null for an empty StrID, so the contact must have a
                // StrID here for the foreach to run.
                AddressBookLdapGroup[] groups = GetContactGroups(contact.StrID, true, null);
                foreach (AddressBookLdapGroup group in groups)
                {
                    List<AddressBookLdapContact> contacts = new List<AddressBookLdapContact>();
                    // Each member is cast to AddressBookLdapContact by the foreach, and the match
                    // ignores case.
                    foreach (AddressBookLdapContact cont in group.Contacts)
                    {
                        if (string.Compare(contact.StrID, cont.StrID, StringComparison.InvariantCultureIgnoreCase) == 0) continue;
                        contacts.Add(cont);
                    }

                    group.Contacts = contacts.ToArray();
                    // UpdateAddressBookGroup also rewrites the group's attributes before
                    // reconciling. It calls RemoveContactsFromGroup, not this method, so control
                    // does not come back here.
                    UpdateAddressBookGroup(group);
                }
            }
        }

        /// <summary>
        /// Does not check IsConnected itself, so callers must; the public GetAddressBookContact
        /// wrapper does. The first matching entry wins, and null means no match.
        /// </summary>
        internal AddressBookLdapContact GetContact(string str_id, bool loadGroups)
        {
            AddressBookLdapContact ldapContact = null;

            Dictionary<string, string> namesValues = new Dictionary<string, string>();
            // The StrID property is mapped to its contact LDAP attribute, and CreateSearchRequest
            // escapes the value.
            namesValues.Add(AddressBookLdapHelper.GetLdapAttributeNameByProperty("StrID", _settings, AddressBookLdapEntryType.Contact), str_id);

            SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, _settings.Contact.SearchClass, namesValues);
            SearchResponse searchResponse = null;
            try
            {
                searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
            }
            catch (DirectoryException ex)
            {
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }

            if (searchResponse != null)
            {
                if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                {
                    ldapContact = new AddressBookLdapContact(_settings);
                    ldapContact.Init(searchResponse.Entries[0], this);

                    return ldapContact;
                }
            }
            else
            {
                throw new WebMailLdapException("Invalid LDAP response.");
            }

            return ldapContact;
        }

        /// <summary>
        /// Works like GetContact but over the group classes. loadContacts is passed to Init and
        /// decides whether members are loaded.
        /// </summary>
        internal AddressBookLdapGroup GetGroup(string str_id, bool loadContacts)
        {
            AddressBookLdapGroup ldapGroup = null;

            Dictionary<string, string> namesValues = new Dictionary<string, string>();
            namesValues.Add(AddressBookLdapHelper.GetLdapAttributeNameByProperty("StrID", _settings, AddressBookLdapEntryType.Group), str_id);

            SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, _settings.Group.SearchClass, namesValues);
            SearchResponse searchResponse = null;
            try
            {
                searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
            }
            catch (DirectoryException ex)
            {
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }

            if (searchResponse != null)
            {
                if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                {
                    ldapGroup = new AddressBookLdapGroup(_settings);
                    ldapGroup.Init(searchResponse.Entries[0], this, loadContacts);

                    return ldapGroup;
                }
            }
            else
            {
                throw new WebMailLdapException("Invalid LDAP response.");
            }

            return ldapGroup;
        }

        /// <summary>
        /// Finds groups either by a list of uids matched against SearchBy, or by the contact's
        /// StrID matched against SearchValue. The uid list takes precedence; with neither, null is
        /// returned and no request is sent. Every matching group is loaded, with members if
        /// loadContacts is set.
        /// </summary>
        internal AddressBookLdapGroup[] GetContactGroups(string contactStrID, bool loadContacts, string[] groupsUids)
        {
            List<AddressBookLdapGroup> groups = new List<AddressBookLdapGroup>();

            StringBuilder filterBuilder = new StringBuilder("(&");
            foreach (string searchClass in _settings.Group.SearchClass)
            {
                filterBuilder.AppendFormat("(objectClass={0})", searchClass);
            }

            // looking by groups uids
            if (groupsUids != null && groupsUids.Length > 0)
            {
                // The uid terms sit in an OR inside the outer AND: for class g1 and uids u1 and u2
                // with SearchBy id, the filter is (&(objectClass=g1)(|(id=u1)(id=u2))).
                filterBuilder.Append("(|");
                foreach (string uid in groupsUids)
                {
                    filterBuilder.AppendFormat("({0}={1})", _settings.Group.Contacts.SearchBy, EscapeLdapFilterValue(uid));
                }
                filterBuilder.Append(")");
            }

            // looking by contact uid
            else if (!string.IsNullOrEmpty(contactStrID))
            {
                // Matches groups whose SearchValue attribute holds the contact's StrID, which is
                // how group-side membership stores members.
                filterBuilder.AppendFormat("({0}={1})", _settings.Group.Contacts.SearchValue, EscapeLdapFilterValue(contactStrID));
            }
            else
            {
                return null;
            }

            // Closes the outer AND opened with the StringBuilder.
            filterBuilder.Append(")");

            // The filter is already complete and escaped, so the overload that takes a raw filter
            // is used.
            SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, filterBuilder.ToString(), null);
            SearchResponse searchResponse = null;
            try
            {
                searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
            }
            catch (DirectoryException ex)
            {
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }

            if (searchResponse != null)
            {
                if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                {
                    foreach (SearchResultEntry entry in searchResponse.Entries)
                    {
                        AddressBookLdapGroup ldapGroup = new AddressBookLdapGroup(_settings);
                        ldapGroup.Init(entry, this, loadContacts);

                        groups.Add(ldapGroup);
                    }
                }
            }
            else
            {
                throw new WebMailLdapException("Invalid LDAP response.");
            }

            return groups.ToArray();
        }

        /// <summary>
        /// Finds contacts whose SearchValue attribute equals the group's SearchBy value, so it
        /// reflects contact-side membership. It returns null rather than an empty array when none
        /// match, and callers check for that.
        /// </summary>
        internal AddressBookLdapContact[] GetGroupContacts(AddressBookLdapGroup group)
        {
            List<AddressBookLdapContact> contacts = null;

            StringBuilder filterBuilder = new StringBuilder("(&");
            foreach (string searchClass in _settings.Contact.SearchClass)
            {
                filterBuilder.AppendFormat("(objectClass={0})", searchClass);
            }

            // The group's value is escaped before it is placed in the filter, like every other
            // value this class builds into a filter.
            filterBuilder.AppendFormat("({0}={1})", _settings.Group.Contacts.SearchValue, EscapeLdapFilterValue(group.GetLdapAttributeValue(_settings.Group.Contacts.SearchBy)));
            filterBuilder.Append(")");

            SearchRequest searchRequest = CreateSearchRequest(_settings.Ldap.BaseDn, filterBuilder.ToString(), null);
            SearchResponse searchResponse = null;
            try
            {
                searchResponse = _ldapConnection.SendRequest(searchRequest) as SearchResponse;
            }
            catch (DirectoryException ex)
            {
                Log.WriteException(ex);
                throw new WebMailLdapException(ex);
            }

            if (searchResponse != null)
            {
                if (searchResponse.Entries != null && searchResponse.Entries.Count > 0)
                {
                    contacts = new List<AddressBookLdapContact>();

                    foreach (SearchResultEntry entry in searchResponse.Entries)
                    {
                        AddressBookLdapContact ldapContact = new AddressBookLdapContact(_settings);
                        ldapContact.Init(entry, this);

                        contacts.Add(ldapContact);
                    }
                }
            }
            else
            {
                throw new WebMailLdapException("Invalid LDAP response.");
            }

            // A null list means the server returned no entries; otherwise every loaded contact is
            // returned.
            return contacts != null ? contacts.ToArray() : null;
        }
        #endregion
    }
}
