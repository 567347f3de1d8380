/*
 * Holds one address-book contact and converts it between a database row, vCard 3.0 text and
 * address-book storage. On export, the DataRow constructor loads the fields and createContact
 * writes them as CRLF-separated vCard lines, creating and saving any missing group or contact UID
 * along the way. On import, ParseVCard unfolds the text into ICalLines, InitFromICalLines copies
 * those lines into the same fields, and ProcessParsedContact creates or updates the stored group
 * and contact. Acct must be set before ProcessParsedContact, and before createContact whenever a
 * UID is missing, because both build their storage from it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using WebMail;

namespace Calendar_NET
{
	internal class vCardContact
	{
		#region vCard properties

		/// <summary>
		/// Starts at -1 for a contact with no row. It is filled from id_addr or X-AL-WMP-ADDRID and
		/// appended to the generated contact UID.
		/// </summary>
		protected long _id = -1;
		/// <summary>
		/// createContact writes the group id only when this is above zero, so the default -1 and a
		/// failed parse (0) both suppress it.
		/// </summary>
		protected int _group_id = -1;
		protected string _group_name = string.Empty;
		/// <summary>
		/// String UID of the group. createContact generates it when empty, and ProcessParsedContact
		/// uses it to find an existing group.
		/// </summary>
		private string _group_uid = string.Empty;
		protected string _h_email = string.Empty;
		protected string _fullname = string.Empty;
		protected string _notes = string.Empty;
		protected string _h_street = string.Empty;
		protected string _h_city = string.Empty;
		protected string _h_state = string.Empty;
		protected string _h_zip = string.Empty;
		protected string _h_country = string.Empty;
		protected string _h_phone = string.Empty;
		protected string _h_fax = string.Empty;
		protected string _h_mobile = string.Empty;
		protected string _h_web = string.Empty;
		protected string _b_email = string.Empty;
		protected string _b_company = string.Empty;
		protected string _b_street = string.Empty;
		protected string _b_city = string.Empty;
		protected string _b_state = string.Empty;
		protected string _b_zip = string.Empty;
		protected string _b_country = string.Empty;
		protected string _b_job_title = string.Empty;
		protected string _b_department = string.Empty;
		protected string _b_office = string.Empty;
		protected string _b_phone = string.Empty;
		protected string _b_fax = string.Empty;
		protected string _b_web = string.Empty;
		protected string _other_email = string.Empty;
		/// <summary>
		/// The three birthday parts are written as BDAY only when all of them are positive; zero in
		/// any part means no birthday.
		/// </summary>
		protected byte _birthday_day;
		protected byte _birthday_month;
		protected Int16 _birthday_year;
		/// <summary>
		/// Contact UID. When it is empty, createContact generates it and saves it, and
		/// ProcessParsedContact uses it with the user id to find an existing contact.
		/// </summary>
		private string _str_id = string.Empty;
		/// <summary>
		/// MinValue means no known revision. createContact replaces it with the current UTC time,
		/// and ProcessParsedContact raises it to Constants.MinDate before storing.
		/// </summary>
		protected DateTime _date_modified = DateTime.MinValue;

		#endregion vCard properties

		/// <summary>
		/// Source of the address-book storage used by createContact and ProcessParsedContact.
		/// ParseVCard leaves it null, so callers must assign it.
		/// </summary>
		protected Account _acct;
		public Account Acct
		{
			get { return _acct; }
			set { _acct = value; }
		}

		protected DataRow _event_data;

		public string GroupStrID
		{
			get { return _group_uid; }
		}

		public string StrID
		{
			get { return _str_id; }
		}

		/// <summary>
		/// Filled by ParseVCard and read by InitFromICalLines, in that order; the fields stay at
		/// their defaults until InitFromICalLines runs.
		/// </summary>
		public List<iCalLine> ICalLines = new List<iCalLine>();

		/// <summary>
		/// Used only by ParseVCard, so a parsed contact starts with default fields and no account.
		/// </summary>
		private vCardContact()
		{
		}
		
		/// <summary>
		/// Copies one address-book row into the fields. The id_group, id_addr and birthday columns
		/// must hold numbers, since Convert throws on DBNull. A null date_modified becomes
		/// MinValue, which createContact later replaces.
		/// </summary>
		public vCardContact(DataRow contact_data)
		{
			_group_id = Convert.ToInt32(contact_data["id_group"]);
			_group_name = Utils.ConvertFromDBString(null, contact_data["group_nm"].ToString());
			_group_uid = Utils.ConvertFromDBString(null, contact_data["gr_str_id"].ToString());
			
			_id = Convert.ToInt32(contact_data["id_addr"]);
			_h_email = Utils.ConvertFromDBString(null, contact_data["h_email"].ToString());
			_fullname = Utils.ConvertFromDBString(null, contact_data["fullname"].ToString());
			_notes = Utils.ConvertFromDBString(null, contact_data["notes"].ToString());
			_h_street = Utils.ConvertFromDBString(null, contact_data["h_street"].ToString());
			_h_city = Utils.ConvertFromDBString(null, contact_data["h_city"].ToString());
			_h_state = Utils.ConvertFromDBString(null, contact_data["h_state"].ToString());
			_h_zip = Utils.ConvertFromDBString(null, contact_data["h_zip"].ToString());
			_h_country = Utils.ConvertFromDBString(null, contact_data["h_country"].ToString());
			_h_phone = Utils.ConvertFromDBString(null, contact_data["h_phone"].ToString());
			_h_fax = Utils.ConvertFromDBString(null, contact_data["h_fax"].ToString());
			_h_mobile = Utils.ConvertFromDBString(null, contact_data["h_mobile"].ToString());
			_h_web = Utils.ConvertFromDBString(null, contact_data["h_web"].ToString());
			_b_email = Utils.ConvertFromDBString(null, contact_data["b_email"].ToString());
			_b_company = Utils.ConvertFromDBString(null, contact_data["b_company"].ToString());
			_b_street = Utils.ConvertFromDBString(null, contact_data["b_street"].ToString());
			_b_city = Utils.ConvertFromDBString(null, contact_data["b_city"].ToString());
			_b_state = Utils.ConvertFromDBString(null, contact_data["b_state"].ToString());
			_b_zip = Utils.ConvertFromDBString(null, contact_data["b_zip"].ToString());
			_b_country = Utils.ConvertFromDBString(null, contact_data["b_country"].ToString());
			_b_job_title = Utils.ConvertFromDBString(null, contact_data["b_job_title"].ToString());
			_b_department = Utils.ConvertFromDBString(null, contact_data["b_department"].ToString());
			_b_office = Utils.ConvertFromDBString(null, contact_data["b_office"].ToString());
			_b_phone = Utils.ConvertFromDBString(null, contact_data["b_phone"].ToString());
			_b_fax = Utils.ConvertFromDBString(null, contact_data["b_fax"].ToString());
			_b_web = Utils.ConvertFromDBString(null, contact_data["b_web"].ToString());
			_other_email = Utils.ConvertFromDBString(null, contact_data["other_email"].ToString());
			_birthday_day = Convert.ToByte(contact_data["birthday_day"]);
			_birthday_month = Convert.ToByte(contact_data["birthday_month"]);
			_birthday_year = Convert.ToInt16(contact_data["birthday_year"]);
			_str_id = Utils.ConvertFromDBString(null, contact_data["str_id"].ToString());
			_date_modified = (contact_data["date_modified"] != DBNull.Value) ? Convert.ToDateTime(contact_data["date_modified"]) : DateTime.MinValue;
		}

		/// <summary>
		/// Builds the vCard text one CRLF-terminated property at a time; most optional properties
		/// are written only when non-empty. This is not read-only: it may store newly generated
		/// group and contact UIDs and update _date_modified, so a second call reuses those values.
		/// </summary>
		public string createContact()
		{
			StringBuilder sb = new StringBuilder("BEGIN:VCARD\r\n");
			sb.Append("VERSION:3.0\r\n");

			if(!String.IsNullOrEmpty(_group_name))
			{
				// In most calls the numeric first argument equals the length of the text before
				// the value on that line, e.g. 3 for "FN:" and 30 for the home EMAIL prefix.
				sb.AppendFormat("X-WR-GROUPNAME:{0}\r\n", iCalendar.EscapeAndJoinAndFold(19, _group_name));
			}
			if (_group_id > 0)
			{
				if(string.IsNullOrEmpty(_group_uid))
				{
					// The generated group UID is a fixed prefix followed by the group id, so group
					// 7 gets the prefix with "7" appended. If the group cannot be loaded, the UID
					// lives only in this object.
					_group_uid = "5765624D61696C50726F" + _group_id;
					AddressBookStorage storage = AddressBookStorageCreator.CreateAddressBookStorage(_acct);
					AddressBookGroup group = storage.GetAddressBookGroup(_group_id);
					if (group != null)
					{
						group.StrID = _group_uid;
						storage.UpdateAddressBookGroup(group);
					}
				}
				sb.AppendFormat("X-WR-GROUPID:{0}\r\n", iCalendar.EscapeAndJoinAndFold(19, _group_uid));
			}
			if(!String.IsNullOrEmpty(_h_email))
			{
				sb.AppendFormat("EMAIL;TYPE=internet;TYPE=home:{0}\r\n", iCalendar.EscapeAndJoinAndFold(30, _h_email));
			}
			if (!String.IsNullOrEmpty(_fullname))
			{
				sb.AppendFormat("FN:{0}\r\n", iCalendar.EscapeAndJoinAndFold(3, _fullname));
			}
			if (!String.IsNullOrEmpty(_notes))
			{
				sb.AppendFormat("NOTE:{0}\r\n", iCalendar.EscapeAndJoinAndFold(5, _notes));
			}
			// Always written, even when every part is empty, which gives "ADR;TYPE=home:;;;;;;".
			// The two leading empty components are the vCard post-office box and extended-address
			// slots, which puts the street at index 2, where InitFromICalLines reads it.
			sb.AppendFormat("ADR;TYPE=home:;;{0};{1};{2};{3};{4}\r\n",
				iCalendar.EscapeAndJoinAndFold(14, _h_street),
				iCalendar.EscapeAndJoinAndFold(14, _h_city),
				iCalendar.EscapeAndJoinAndFold(14, _h_state),
				iCalendar.EscapeAndJoinAndFold(14, _h_zip),
				iCalendar.EscapeAndJoinAndFold(14, _h_country));
			if (!String.IsNullOrEmpty(_h_phone))
			{
				sb.AppendFormat("TEL;TYPE=home:{0}\r\n", iCalendar.EscapeAndJoinAndFold(14, _h_phone));
			}
			if (!String.IsNullOrEmpty(_h_fax))
			{
				sb.AppendFormat("TEL;TYPE=home;TYPE=fax:{0}\r\n", iCalendar.EscapeAndJoinAndFold(23, _h_fax));
			}
			if (!String.IsNullOrEmpty(_h_mobile))
			{
				sb.AppendFormat("TEL;TYPE=home;TYPE=cell:{0}\r\n", iCalendar.EscapeAndJoinAndFold(24, _h_mobile));
			}
			if (!String.IsNullOrEmpty(_h_web))
			{
				sb.AppendFormat("URL;TYPE=home:{0}\r\n", iCalendar.EscapeAndJoinAndFold(14, _h_web));
			}
			if (!String.IsNullOrEmpty(_b_email))
			{
				sb.AppendFormat("EMAIL;TYPE=internet;TYPE=work:{0}\r\n", iCalendar.EscapeAndJoinAndFold(30, _b_email));
			}
			// The office goes into the extended-address slot at index 1, so street through country
			// sit at indexes 2 to 6, matching the work ADR reader.
			sb.AppendFormat("ADR;TYPE=work:;{0};{1};{2};{3};{4};{5}\r\n",
				iCalendar.EscapeAndJoinAndFold(14, _b_office),
				iCalendar.EscapeAndJoinAndFold(14, _b_street),
				iCalendar.EscapeAndJoinAndFold(14, _b_city),
				iCalendar.EscapeAndJoinAndFold(14, _b_state),
				iCalendar.EscapeAndJoinAndFold(14, _b_zip),
				iCalendar.EscapeAndJoinAndFold(14, _b_country));
			// The department is written only as the second ORG component after the company, even
			// when the company is empty (giving "ORG:;Dept"); the company alone is written without
			// a separator.
			if (!String.IsNullOrEmpty(_b_department))
			{
				sb.AppendFormat("ORG:{0};{1}\r\n", iCalendar.EscapeAndJoinAndFold(4, _b_company), iCalendar.EscapeAndJoinAndFold(4, _b_department));
			}
			else if (!String.IsNullOrEmpty(_b_company))
			{
				sb.AppendFormat("ORG:{0}\r\n", iCalendar.EscapeAndJoinAndFold(4, _b_company));
			}
			if (!String.IsNullOrEmpty(_b_job_title))
			{
				sb.AppendFormat("TITLE:{0}\r\n", iCalendar.EscapeAndJoinAndFold(6, _b_job_title));
			}
			if (!String.IsNullOrEmpty(_b_phone))
			{
				sb.AppendFormat("TEL;TYPE=work:{0}\r\n", iCalendar.EscapeAndJoinAndFold(14, _b_phone));
			}
			if (!String.IsNullOrEmpty(_b_fax))
			{
				sb.AppendFormat("TEL;TYPE=work;TYPE=fax:{0}\r\n", iCalendar.EscapeAndJoinAndFold(23, _b_fax));
			}
			if (!String.IsNullOrEmpty(_b_web))
			{
				sb.AppendFormat("URL;TYPE=work:{0}\r\n", iCalendar.EscapeAndJoinAndFold(14, _b_web));
			}
			if (!String.IsNullOrEmpty(_other_email))
			{
				sb.AppendFormat("EMAIL;TYPE=internet:{0}\r\n", iCalendar.EscapeAndJoinAndFold(20, _other_email));
			}
			// Month and day are padded to two digits and the year is not, so month 3 and day 7
			// become "03" and "07".
			if (_birthday_day > 0 && _birthday_month > 0 && _birthday_year > 0)
			{
				sb.AppendFormat("BDAY:{0}-{1}-{2}\r\n",
					_birthday_year.ToString(System.Globalization.CultureInfo.InvariantCulture),
					_birthday_month.ToString("D2", System.Globalization.CultureInfo.InvariantCulture),
					_birthday_day.ToString("D2", System.Globalization.CultureInfo.InvariantCulture));
			}

			// Storing the generated time in the field keeps REV stable across repeated calls on
			// the same object.
			if(_date_modified == DateTime.MinValue)
			{
				_date_modified = DateTime.Now.ToUniversalTime();
			}
			// In this custom format, T and Z are not format specifiers, so they appear literally
			// around the date and time digits.
			sb.AppendFormat("REV:{0}\r\n", _date_modified.ToString(@"yyyyMMddTHHmmssZ"));

			if(String.IsNullOrEmpty(_str_id))
			{
				// The contact UID is a fixed prefix plus the row id. Saving it to storage lets
				// later exports of the same contact reuse the UID instead of generating it again.
				_str_id = "040000008200E00074C5B7101A82E008" + _id.ToString(System.Globalization.CultureInfo.InvariantCulture);
				AddressBookStorage storage = AddressBookStorageCreator.CreateAddressBookStorage(_acct);
				AddressBookContact contact = storage.GetAddressBookContact(_id);
				contact.StrID = _str_id;
				storage.UpdateAddressBookContact(contact);
			}
			// Unlike the other properties, the UID value is folded without escaping.
			sb.AppendFormat("UID:{0}\r\n", iCalendar.JoinAndFold(4, _str_id));

			sb.Append("END:VCARD\r\n");

			return sb.ToString();
		}

		/// <summary>
		/// Does nothing when ICalLines is empty. Otherwise each field is overwritten from its vCard
		/// property and reset to empty when that property is absent. The address id, group id,
		/// group name and group UID keep their previous values when absent, and an unparsable BDAY
		/// leaves the birthday unchanged.
		/// </summary>
		public void InitFromICalLines()
		{
			if (ICalLines.Count > 0)
			{
				// This case-insensitive multimap can hold two TYPE entries at once. It is reused
				// for several lookups, so it must be cleared before each new parameter set, or
				// stale TYPE values would join the next query.
				DublicatedKeyDictionary<string, string> dict = new DublicatedKeyDictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);
				iCalLine line = iCalLine.GetICalLineForKey("X-AL-WMP-ADDRID", ICalLines);
				if (line != null)
				{
					// If the value is not a number, TryParse sets _id to 0, and the same happens
					// to _group_id below.
					long.TryParse(line.Value, out _id);
				}
				line = iCalLine.GetICalLineForKey("X-AL-WMP-GROUPID", ICalLines);
				if (line != null)
				{
					int.TryParse(line.Value, out _group_id);
				}
				line = iCalLine.GetICalLineForKey("X-WR-GROUPNAME", ICalLines);
				if (line != null)
				{
					_group_name = line.ValueUnescaped;
				}
				line = iCalLine.GetICalLineForKey("X-WR-GROUPID", ICalLines);
				if (line != null)
				{
					_group_uid = line.ValueUnescaped;
				}

				dict.Add("TYPE", "internet");
				dict.Add("TYPE", "home");
				// The line must carry both TYPE=internet and TYPE=home, the same pair
				// createContact writes for the home email.
				line = iCalLine.GetICalLineFromArrayByParameters("EMAIL", dict, ICalLines);
				if (line != null)
				{
					_h_email = line.ValueUnescaped;
				}
				else
				{
					_h_email = string.Empty;
				}

				dict.Clear();
				line = iCalLine.GetICalLineForKey("FN", ICalLines);
				if (line != null)
				{
					_fullname = line.ValueUnescaped;
				}
				else
				{
					_fullname = string.Empty;
				}

				line = iCalLine.GetICalLineForKey("NOTE", ICalLines);
				if (line != null)
				{
					_notes = line.ValueUnescaped;
				}
				else
				{
					_notes = string.Empty;
				}

				// Components are mapped by position: 2 street, 3 city, 4 state, 5 zip, 6 country;
				// indexes 0 and 1 are ignored for home. Positions beyond the returned array keep
				// their previous values.
				line = iCalLine.GetICalLineFromArrayByParameter("ADR", new KeyValuePair<string,string>("TYPE", "home"), ICalLines);
				if (line != null)
				{
					// The raw value is split first and each part is unescaped afterwards; the
					// whole-line ValueUnescaped is not used here.
					string[] address_parts = iCalLine.SplitBySemicolonAndUnescapeEachElement(line.Value);
					for (int i = 0; i < address_parts.Length; i++)
					{
						switch (i)
						{
							case 2:
								_h_street = address_parts[i];
								break;
							case 3:
								_h_city = address_parts[i];
								break;
							case 4:
								_h_state = address_parts[i];
								break;
							case 5:
								_h_zip = address_parts[i];
								break;
							case 6:
								_h_country = address_parts[i];
								break;
						}
					}
				}
				else
				{
					_h_street = _h_city = _h_state = _h_zip = _h_country = string.Empty;
				}

				line = iCalLine.GetICalLineFromArrayByParameter("TEL", new KeyValuePair<string, string>("TYPE", "home"), ICalLines);
				if (line != null)
				{
					_h_phone = line.ValueUnescaped;
				}
				else
				{
					_h_phone = string.Empty;
				}

				// The dictionary is empty here because it was cleared before the FN lookup, so
				// only home and fax are required.
				dict.Add("TYPE", "home");
				dict.Add("TYPE", "fax");
				line = iCalLine.GetICalLineFromArrayByParameters("TEL", dict, ICalLines);
				if (line != null)
				{
					_h_fax = line.ValueUnescaped;
				}
				else
				{
					_h_fax = string.Empty;
				}

				dict.Clear();
				dict.Add("TYPE", "home");
				dict.Add("TYPE", "cell");
				line = iCalLine.GetICalLineFromArrayByParameters("TEL", dict, ICalLines);
				if (line != null)
				{
					_h_mobile = line.ValueUnescaped;
				}
				else
				{
					_h_mobile = string.Empty;
				}

				dict.Clear();
				line = iCalLine.GetICalLineFromArrayByParameter("URL", new KeyValuePair<string, string>("TYPE", "home"), ICalLines);
				if (line != null)
				{
					_h_web = line.ValueUnescaped;
				}
				else
				{
					_h_web = string.Empty;
				}

				dict.Add("TYPE", "internet");
				dict.Add("TYPE", "work");
				line = iCalLine.GetICalLineFromArrayByParameters("EMAIL", dict, ICalLines);
				if (line != null)
				{
					_b_email = line.ValueUnescaped;
				}
				else
				{
					_b_email = string.Empty;
				}

				dict.Clear();
				line = iCalLine.GetICalLineForKey("ORG", ICalLines);
				if (line != null)
				{
					// The first component is the company and the optional second is the
					// department. With a single component, the department keeps its previous
					// value.
					string[] split_entry = iCalLine.SplitBySemicolonAndUnescapeEachElement(line.Value);
					if (split_entry.Length > 1)
					{
						_b_department = split_entry[1];
					}
					_b_company = split_entry[0];
				}
				else
				{
					_b_company = string.Empty;
					_b_department = string.Empty;
				}

				line = iCalLine.GetICalLineFromArrayByParameter("ADR", new KeyValuePair<string, string>("TYPE", "work"), ICalLines);
				if (line != null)
				{
					// Same positional mapping as the home address, except that index 1 fills the
					// office.
					string[] address_parts = iCalLine.SplitBySemicolonAndUnescapeEachElement(line.Value);
					for (int i = 0; i < address_parts.Length; i++)
					{
						switch (i)
						{
							case 1:
								_b_office = address_parts[i];
								break;
							case 2:
								_b_street = address_parts[i];
								break;
							case 3:
								_b_city = address_parts[i];
								break;
							case 4:
								_b_state = address_parts[i];
								break;
							case 5:
								_b_zip = address_parts[i];
								break;
							case 6:
								_b_country = address_parts[i];
								break;
						}
					}
				}
				else
				{
					_b_office = _b_street = _b_city = _b_state = _b_zip = _b_country = string.Empty;
				}

				line = iCalLine.GetICalLineForKey("TITLE", ICalLines);
				if (line != null)
				{
					_b_job_title = line.ValueUnescaped;
				}
				else
				{
					_b_job_title = string.Empty;
				}

				line = iCalLine.GetICalLineFromArrayByParameter("TEL", new KeyValuePair<string, string>("TYPE", "work"), ICalLines);
				if (line != null)
				{
					_b_phone = line.ValueUnescaped;
				}
				else
				{
					_b_phone = string.Empty;
				}

				dict.Add("TYPE", "work");
				dict.Add("TYPE", "fax");
				line = iCalLine.GetICalLineFromArrayByParameters("TEL", dict, ICalLines);
				if (line != null)
				{
					_b_fax = line.ValueUnescaped;
				}
				else
				{
					_b_fax = string.Empty;
				}

				dict.Clear();
				line = iCalLine.GetICalLineFromArrayByParameter("URL", new KeyValuePair<string, string>("TYPE", "work"), ICalLines);
				if (line != null)
				{
					_b_web = line.ValueUnescaped;
				}
				else
				{
					_b_web = string.Empty;
				}

				// Matches any EMAIL line carrying TYPE=internet, the only parameter createContact
				// writes for the other email.
				line = iCalLine.GetICalLineFromArrayByParameter("EMAIL", new KeyValuePair<string, string>("TYPE", "internet"), ICalLines);
				if (line != null)
				{
					_other_email = line.ValueUnescaped;
				}
				else
				{
					_other_email = string.Empty;
				}

				line = iCalLine.GetICalLineForKey("BDAY", ICalLines);
				if (line != null)
				{
					DateTime dt = DateTime.MinValue;
					// Only the yyyy-MM-dd form is accepted. On failure the branch is skipped and
					// the old birthday remains, unlike a missing BDAY, which zeroes all three
					// parts.
					if (DateTime.TryParseExact(line.Value, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, out dt))
					{
						_birthday_year = (Int16)dt.Year;
						_birthday_month = (byte)dt.Month;
						_birthday_day = (byte)dt.Day;
					}
				}
				else
				{
					_birthday_year = _birthday_month = _birthday_day = 0;
				}

				line = iCalLine.GetICalLineForKey("REV", ICalLines);
				if (line != null)
				{
					// If parsing fails, TryParseExact sets _date_modified to MinValue, the same
					// value used when REV is missing.
					DateTime.TryParseExact(line.ValueUnescaped, @"yyyyMMddTHHmmssZ", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal, out _date_modified);
				}
				else
				{
					_date_modified = DateTime.MinValue;
				}

				line = iCalLine.GetICalLineForKey("UID", ICalLines);
				if (line != null)
				{
					_str_id = line.ValueUnescaped;
				}
				else
				{
					_str_id = string.Empty;
				}
			}
		}

		/// <summary>
		/// Splits the text on CRLF and unfolds continuation lines. A CRLF followed by one space or
		/// tab joins the next line, dropping the CRLF and that single whitespace character. For
		/// "NOTE:ab\r\n cd\r\n", "NOTE:ab" is read, the space at index 9 triggers a continuation,
		/// "cd" is appended, and one line "NOTE:abcd" is parsed. Text with no CRLF at all returns
		/// null.
		/// </summary>
		public static vCardContact ParseVCard(string strContact)
		{
			// The whole input text is written to the log.
			Log.WriteLine("ParseVCard", String.Format("CWmpContact::ParseVCard. Parse:\r\n{0}", strContact));
			vCardContact contact = null;
			int unfold_processed_pos = 0;
			int pos = strContact.IndexOf("\r\n");
			if (pos >= 0)
			{
				bool has_additional_spaces;
				// The account is not set here; callers must assign Acct before storing the result.
				contact = new vCardContact();
				while (pos >= 0)
				{
					StringBuilder sb = new StringBuilder(strContact.Substring(unfold_processed_pos, pos - unfold_processed_pos));
					unfold_processed_pos = pos + 2;

					// When the CRLF ends the string, the position moves to the last character. The
					// next search from there finds no CRLF, which ends the loop.
					if (unfold_processed_pos < strContact.Length)
					{
						has_additional_spaces = true;
						do 
						{
							// Each continuation removes only one leading whitespace character; any
							// further spaces stay in the value.
							if (unfold_processed_pos < strContact.Length && (strContact[unfold_processed_pos] == '\t' || strContact[unfold_processed_pos] == ' ')) // second char is space \t
							{
								unfold_processed_pos++;
								pos = strContact.IndexOf("\r\n", unfold_processed_pos);
								if (pos < 0)
								{
									// A continuation with no closing CRLF runs to the end of the
									// text.
									pos = strContact.Length;
								}
								sb.Append(strContact.Substring(unfold_processed_pos, pos - unfold_processed_pos));
								unfold_processed_pos = Math.Min(pos + 2, strContact.Length);
							}
							else
							{
								has_additional_spaces = false;
							}
						}
						while (has_additional_spaces);
					}
					else
					{
						unfold_processed_pos = strContact.Length - 1;
					}

					// Lines for which Parse returns null are dropped without error.
					iCalLine line = iCalLine.Parse(sb.ToString());
					if (line != null)
					{
						contact.ICalLines.Add(line);
					}

					pos = strContact.IndexOf("\r\n", unfold_processed_pos);
				}
			}

			return contact;
		}

		/// <summary>
		/// Writes the parsed fields into storage for user_id and throws CalendarException when Acct
		/// is null. A group is resolved by its UID only when a group name is present: it is created
		/// if missing and renamed if found. The contact is then matched by user id and UID, and
		/// updated or created. An existing contact keeps its groups when no group was resolved.
		/// </summary>
		public void ProcessParsedContact(int user_id)
		{
			if (_acct == null)
			{
				throw new CalendarException("Account is NULL.");
			}

			AddressBookStorage bs = AddressBookStorageCreator.CreateAddressBookStorage(_acct);
			try
			{
				bs.Connect();

				AddressBookGroup group = null;
				if (!String.IsNullOrEmpty(_group_name))
				{
					group = bs.GetAddressBookGroup(_group_uid);
					if (group == null)
					{
						group = new AddressBookGroup();
						group.IDUser = user_id;
						group.GroupName = _group_name;
						group.StrID = _group_uid;
						// The object returned by storage replaces the local one, so the contact is
						// linked to the stored group.
						group = bs.CreateAddressBookGroup(group);
					}
					else
					{
						group.GroupName = _group_name;
						bs.UpdateAddressBookGroup(group);
					}
				}

				AddressBookContact contact = bs.GetAddressBookContact(user_id, _str_id);
				bool exists = true;
				if (contact == null)
				{
					exists = false;
					contact = new AddressBookContact();
				}
				if (group != null)
				{
					contact.Groups = new AddressBookGroup[] { group };
				}
				contact.HEmail = _h_email;
				contact.FullName = _fullname;
				contact.Notes = _notes;
				contact.HStreet = _h_street;
				contact.HCity = _h_city;
				contact.HState = _h_state;
				contact.HZip = _h_zip;
				contact.HCountry = _h_country;
				contact.HPhone = _h_phone;
				contact.HFax = _h_fax;
				contact.HMobile = _h_mobile;
				contact.HWeb = _h_web;
				contact.BEmail = _b_email;
				contact.BCompany = _b_company;
				contact.BStreet = _b_street;
				contact.BCity = _b_city;
				contact.BState = _b_state;
				contact.BZip = _b_zip;
				contact.BCountry = _b_country;
				contact.BJobTitle = _b_job_title;
				contact.BDepartment = _b_department;
				contact.BOffice = _b_office;
				contact.BPhone = _b_phone;
				contact.BFax = _b_fax;
				contact.BWeb = _b_web;
				contact.OtherEmail = _other_email;
				contact.BirthdayDay = _birthday_day;
				contact.BirthdayMonth = _birthday_month;
				contact.BirthdayYear = _birthday_year;
				// A MinValue left by a missing or unparsable REV, or any earlier date, is stored
				// as Constants.MinDate.
				contact.DateModified = _date_modified > Constants.MinDate ? _date_modified : Constants.MinDate;
				if (exists)
				{
					bs.UpdateAddressBookContact(contact);
				}
				else
				{
					// Owner and UID are set only on new contacts, because an existing one was
					// found by those same values.
					contact.IDUser = user_id;
					contact.StrID = _str_id;
					bs.CreateAddressBookContact(contact);
				}
			}
			finally
			{
				// Disconnect runs even when a lookup or write throws.
				bs.Disconnect();
			}
		}
	}
}
